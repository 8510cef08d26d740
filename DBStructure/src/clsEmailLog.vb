''' <summary>
''' Queues outgoing emails as rows in an email log, and later turns the lines still outstanding into
''' sent emails with their attachments. Callers use the nested classes, one per kind of document.
''' Each of them calls the shared CreateEmailLog with fixed run types, an optional email-and-export
''' type and its reference values. CreateEmailLog builds a single SQL batch that inserts a header,
''' its line or lines and, for every run type except Notification, a matching SMS log, then runs
''' that batch as one transaction. CreateOutstandingEmail reads the lines in Outstanding status and
''' passes each one to CreateEmail, which picks a sender class by the line's detail run type and
''' marks failed lines Rejected. GetEmailAttachment picks attachment builders by the same run type,
''' and the resend, cancel and manual-complete methods change line status and then update the owning
''' header's status.
''' </summary>
Public Class clsEmailLog
    Implements IDisposable

#Region "Declarations & Constructor"
    ''' <summary>
    ''' Connection used by the instance methods. The shared methods take their connection as a
    ''' parameter instead, so they can run without an instance of this class.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Shared cache of the CONSIGNMENT defaults. GetEmailAttachment creates it on first use, and it
    ''' is then kept for the life of the process and reused by every instance, whichever connection
    ''' that instance holds.
    ''' </summary>
    Private Shared _typConsignmentDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Shared cache of the INVOICE defaults, created lazily in the same way. It supplies the Yes/No
    ''' settings for the storage and stock-order attachments of warehouse invoices.
    ''' </summary>
    Private Shared _typInvoiceDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Set to True by Dispose(Boolean), and only Dispose(Boolean) reads it.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Stores the connection used by the instance members: resend, cancel, manual completion, the
    ''' outstanding-email pass and attachment building.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        _typConnection = typConnection
    End Sub
#End Region

#Region "Private Functions"
    Private Shared Function GetSQLInsert_EmailLogHeader(ByVal sSQLLogHeaderID As String, ByVal eType As LANTAVIA.Enums.EnumEmailLogRunType, _
                                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sEmailMessage As String = "", Optional ByVal eEmailAndExportType As LANTAVIA.Enums.EnumEmailAndExportType = -1) As String
        GetSQLInsert_EmailLogHeader = ""

        Try
            Dim sSQL As String = ""
            ' The name is padded with a space on each side so it can be joined straight into SQL
            ' text. SQL Server ignores the extra whitespace.
            Dim sRunningNo As String = " @RunningNo "
            Dim typEmailLogHeader As LANTAVIA.Entities.cls_EmailLogHeader = New LANTAVIA.Entities.cls_EmailLogHeader

            ' Maps the header run type enum to its parameter-table ID. Val turns an empty or
            ' non-numeric lookup result into 0.
            typEmailLogHeader.RunningTypeID = Val(clsEmailLogRunTypeVar.GetValue(eType, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
            ' Every header built here starts as Outstanding, whatever its run type.
            typEmailLogHeader.StatusID = Val(clsEmailLogHeaderStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogStatus.Outstanding, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
            ' The creator and the last user are both the user logged in on the connection's
            ' handler.
            typEmailLogHeader.CreateByID = typConnection.chlHandler.UserID
            typEmailLogHeader.LastUserID = typConnection.chlHandler.UserID
            typEmailLogHeader.EmailMessage = sEmailMessage
            ' Stored as given. It is -1 when the caller supplied no email-and-export type, because
            ' that is the optional parameter's default.
            typEmailLogHeader.EmailAndExportType = eEmailAndExportType

            ' With the name used by CreateEmailLog, this produces DECLARE  @EmailLogHeaderID  AS
            ' BIGINT followed by a line break. The later fragments refer to the same name.
            sSQL &= "DECLARE " & sSQLLogHeaderID & " AS BIGINT " & vbCrLf
            sSQL &= "DECLARE " & sRunningNo & " AS Varchar(50) " & vbCrLf

            ' GenerateNumber returns SQL text, which is wrapped in parentheses as a scalar
            ' expression. The running number is therefore worked out when the batch executes, not
            ' when this string is built.
            sSQL &= " SET " & sRunningNo & " = (" & clsCommonFunctions.GenerateNumber("EMAIL_LOG_HEADER", typConnection) & ")"

            ' The insert is given the @RunningNo variable name, so the header's running number
            ' comes from the value set in the statement above.
            sSQL &= clsEmailLogHeader.GetSQL_Insert_EmailLogHeader(typEmailLogHeader, typConnection, sRunningNo) & vbCrLf
            ' @@IDENTITY holds the last identity value created on the connection. This statement
            ' must come straight after the header insert; if any other insert ran between them,
            ' the variable would take that insert's identity instead.
            sSQL &= "SET " & sSQLLogHeaderID & " = @@IDENTITY " & vbCrLf & vbCrLf

            GetSQLInsert_EmailLogHeader = sSQL
        Catch ex As Exception
            ' The error goes through the connection's handler, and the function keeps the empty
            ' string it was given at the start.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the INSERT for one log line, linked to its header through the SQL variable named by
    ''' sSQLLogHeaderID. The text is only valid inside a batch that has already declared and set
    ''' that variable. The line takes RefID and RefNo from the caller, two numeric slots whose
    ''' meaning depends on the run type, and an optional body. Both its status and its group status
    ''' start as Outstanding, with GroupID 0.
    ''' </summary>
    Private Shared Function GetSQLInsert_EmailLogLines(ByVal sSQLLogHeaderID As String, ByVal lReferenceID As Long,
                                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal eEmailLogDetailRunType As LANTAVIA.Enums.EnumEmailLogDetailRunType = -1, _
                                                 Optional ByVal sReferenceNo As String = "", Optional ByVal lNumfield1 As Long = 0, Optional ByVal lNumfield2 As Long = 0, Optional sEmailBody As String = "") As String
        GetSQLInsert_EmailLogLines = ""

        Try
            Dim sSQL As String = ""
            Dim typEmailLogLines As LANTAVIA.Entities.cls_EmailLogLines = New LANTAVIA.Entities.cls_EmailLogLines

            typEmailLogLines.LastUserID = typConnection.chlHandler.UserID
            typEmailLogLines.RefID = lReferenceID
            typEmailLogLines.RefNo = sReferenceNo
            ' Every line built by this method starts in group 0.
            typEmailLogLines.GroupID = 0
            ' Group status and line status both begin as Outstanding. That is the status
            ' CreateOutstandingEmail later selects on, so a new line is picked up on the next
            ' pass.
            typEmailLogLines.GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Outstanding, typConnection, LANTAVIA.Enums.ReturnTypes.ID)
            typEmailLogLines.StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Outstanding, typConnection, LANTAVIA.Enums.ReturnTypes.ID)
            ' The detail run type defaults to -1 when the caller omits it. Val turns an unmatched
            ' lookup into TypeID 0.
            typEmailLogLines.TypeID = Val(clsEmailLogDetailRunTypeVar.GetValue(eEmailLogDetailRunType, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
            ' NumField1 and NumField2 carry whatever the run type needs. The callers below put a
            ' consignment email type, a GL period ID, a document template ID, a file type or a
            ' support task ID here. Both default to 0.
            typEmailLogLines.NumField1 = lNumfield1
            typEmailLogLines.NumField2 = lNumfield2
            typEmailLogLines.Emailbody = sEmailBody

            ' The header is referenced by SQL variable name, not by a numeric ID, because the
            ' header row does not exist yet when this text is built.
            sSQL = clsEmailLogLines.GetSQL_Insert_EmailLogLines(typEmailLogLines, typConnection, sSQLLogHeaderID)

            GetSQLInsert_EmailLogLines = sSQL
        Catch ex As Exception
            ' On error the result stays an empty string, and the caller joins it into its batch as
            ' it is.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Public Functions"


    ''' <summary>
    ''' Queues one email for a single reference. Returns True only when the SQL batch ran
    ''' successfully. Before building any SQL it rejects a header run type that maps to no parameter
    ''' ID, and it rejects a positive email-and-export type that has no email template. The batch
    ''' holds the header, one line and, for every run type except Notification, an SMS log insert
    ''' keyed to the same header variable. The header gets no email message on this path.
    ''' </summary>
    Public Shared Function CreateEmailLog(ByVal eEmailLogHeaderRunType As LANTAVIA.Enums.EnumEmailLogRunType, ByVal lReferenceID As Long, _
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal eEmailLogDetailRunType As LANTAVIA.Enums.EnumEmailLogDetailRunType = -1,
                                          Optional ByVal sReferenceNo As String = "", Optional ByVal lNumfield1 As Long = 0, Optional ByVal lNumfield2 As Long = 0, _
                                          Optional ByVal sEmailBody As String = "", Optional ByVal bWithinTxn As Boolean = False, Optional ByVal eEmailAndExportType As LANTAVIA.Enums.EnumEmailAndExportType = -1) As Boolean
        CreateEmailLog = False

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            ' The header, line and SMS fragments must all receive this same string. Otherwise a
            ' later fragment would refer to a variable the batch never declared.
            Dim sSQLLogHeaderID As String = " @EmailLogHeaderID "

            ' Checked before any SQL is built, so an unmapped run type leaves nothing in the
            ' database. Exit Function returns the function-name value, which is still False.
            If Val(clsEmailLogRunTypeVar.GetValue(eEmailLogHeaderRunType, typConnection, LANTAVIA.Enums.ReturnTypes.ID)) = 0 Then
                bSuccess = False
                typConnection.chlHandler.LogError("CreateEmailLog", "No Reference type Param found to match EnumEmailLogRunType of " & eEmailLogHeaderRunType)
                Exit Function
            End If

            ' Both -1 (omitted) and 0 skip the template check. Only export types above 0 must have
            ' a template before anything is queued.
            If eEmailAndExportType > 0 Then
                If Not clsEmailDocumentTemplate.IsExist_EmailTemplate(eEmailAndExportType, typConnection) Then
                    Dim sExportType As String

                    ' Looks up the EXPORT_MAILING_TYPE parameter whose NumField1 equals the export
                    ' type and takes its Description. The description is used only to name the
                    ' type in the message.
                    sExportType = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", LANTAVIA.Enums.ReturnTypes.NumField1, eEmailAndExportType, LANTAVIA.Enums.ReturnTypes.Description)

                    ' The message EmailTemplate_1 is filled with that description and reported as
                    ' critical. The method then returns False with nothing written.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("EmailTemplate_1", sExportType), MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            ' The empty argument slot leaves the header's email message blank. The list overload
            ' is the only path that sets one.
            sSQL = GetSQLInsert_EmailLogHeader(sSQLLogHeaderID, eEmailLogHeaderRunType, typConnection, , eEmailAndExportType)
            ' The trailing vbCrLf starts the next fragment on a new line of the batch.
            sSQL &= GetSQLInsert_EmailLogLines(sSQLLogHeaderID, lReferenceID, typConnection, eEmailLogDetailRunType, sReferenceNo, lNumfield1, lNumfield2, sEmailBody) & vbCrLf

            ' SMS log rows are built from this email log inside the same batch, so they commit or
            ' fail together with the header and its line.
            If eEmailLogHeaderRunType <> LANTAVIA.Enums.EnumEmailLogRunType.Notification Then
                sSQL &= clsSMSLog.GetSQL_InsertSMSLogFromEmailLog(sSQLLogHeaderID, typConnection)
            End If

            ' With bWithinTxn set, the batch runs on the caller's already open transaction and
            ' nothing is committed or rolled back here; the caller must finish that transaction.
            ' Otherwise the batch goes to CompleteTransaction, the routine this class uses for
            ' every self-contained write.
            If bWithinTxn Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' False after a failed validation, a caught exception or a failed execution. True only
        ' when the chosen execution path reports success.
        Return bSuccess
    End Function
    ''' <summary>
    ''' Queues one header with one line for each reference ID. All lines share sReferenceNo and
    ''' lNumfield1, and sEmailMessage is stored on the header. Unlike the single overload, it checks
    ''' neither the run type mapping nor the email template, and it always runs in its own
    ''' transaction. For IDs {10, 11, 12} the batch is one header insert, three line inserts and,
    ''' unless the run type is Notification, one SMS insert. An empty list gives a header with no
    ''' lines. The nested classes can call it because nested types may use the private members of
    ''' the class that contains them.
    ''' </summary>
    Private Shared Function CreateEmailLog(ByVal eEmailLogHeaderRunType As LANTAVIA.Enums.EnumEmailLogRunType, ByVal lstReferenceID As List(Of Long),
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal eEmailLogDetailRunType As LANTAVIA.Enums.EnumEmailLogDetailRunType = -1,
                                          Optional ByVal sReferenceNo As String = "", Optional ByVal lNumfield1 As Long = 0, Optional ByVal sEmailMessage As String = "", _
                                           Optional ByVal eEmailAndExportType As LANTAVIA.Enums.EnumEmailAndExportType = -1) As Boolean
        CreateEmailLog = False
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sSQLLogHeaderID As String = " @EmailLogHeaderID "

            ' The caller's email message is written on the header here.
            sSQL = GetSQLInsert_EmailLogHeader(sSQLLogHeaderID, eEmailLogHeaderRunType, typConnection, sEmailMessage, eEmailAndExportType)

            ' Each ID becomes its own line, so an ID that appears twice in the list produces two
            ' lines under the same header.
            For Each lReferenceID In lstReferenceID
                sSQL &= GetSQLInsert_EmailLogLines(sSQLLogHeaderID, lReferenceID, typConnection, eEmailLogDetailRunType, sReferenceNo, lNumfield1)
            Next

            ' Same rule as the single overload: every run type except Notification adds SMS log
            ' rows from this header, in the same batch.
            If eEmailLogHeaderRunType <> LANTAVIA.Enums.EnumEmailLogRunType.Notification Then
                sSQL &= clsSMSLog.GetSQL_InsertSMSLogFromEmailLog(sSQLLogHeaderID, typConnection)
            End If

            ' No within-transaction option exists here, so the whole batch is always run and
            ' finished by CompleteTransaction.
            bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Runs the resend SQL for one line in its own transaction. It does not touch the header's
    ''' status; ResendEmail does that afterwards.
    ''' </summary>
    Private Function Resend_EmailLogLine(ByVal lEmailLogLineID As Long) As Boolean
        Resend_EmailLogLine = False

        Try
            Dim sSQL As String = ""

            sSQL = clsEmailLogLines.GetSQL_Resend_EmailLogLines(lEmailLogLineID, _typConnection)
            Resend_EmailLogLine = clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Marks one line Completed and then updates its header's status by line ID. Each step ends the
    ''' method with False if it fails, so True means both updates succeeded.
    ''' </summary>
    Public Function ManuallyComplete_EmailLog(ByVal lEmailLogLineID As Long, Optional ByVal lAddressID As Long = 0) As Boolean
        ManuallyComplete_EmailLog = False

        Try
            ' The line is updated first, so the header update that follows sees the line's new
            ' status.
            If Not clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(lEmailLogLineID, LANTAVIA.Enums.EnumEmailLogDetailStatus.Completed, _typConnection) Then Exit Function
            ' The header is found from the line ID, so callers only need the line.
            If Not clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(lEmailLogLineID, _typConnection) Then Exit Function

            ManuallyComplete_EmailLog = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Resends one line and then updates its header's status. This order matters because the header
    ''' update runs after the line has been reset. If the resend fails, the header is left as it was
    ''' and the method returns False.
    ''' </summary>
    Public Function ResendEmail(ByVal lEmailLogLineID As Long) As Boolean
        ResendEmail = False

        Try
            ' Resend_EmailLogLine commits on its own, so a later failure of the header update does
            ' not undo the resend.
            If Not Resend_EmailLogLine(lEmailLogLineID) Then Exit Function
            If Not clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(lEmailLogLineID, _typConnection) Then Exit Function

            ResendEmail = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Resends every line of one header in a single transaction. The header's status is updated
    ''' only when that transaction succeeds, and the method returns the result of that update.
    ''' </summary>
    Public Function ResendEmail_ByLogHeaderID(ByVal lEmailLogHeaderID As Long) As Boolean
        ResendEmail_ByLogHeaderID = False

        Try
            Dim sSQL As String = ""

            ' The SQL covers all lines of the header, so there is no loop over lines here.
            sSQL = clsEmailLogLines.GetSQL_Resend_EmailLogLines_ByLogHeaderID(lEmailLogHeaderID, _typConnection)

            ' When the resend SQL fails, the header update is skipped and the method keeps False.
            If clsCommonFunctions.CompleteTransaction(_typConnection, sSQL) Then
                ResendEmail_ByLogHeaderID = clsEmailLogHeader.UpdateEmailLogHeaderStatus(lEmailLogHeaderID, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Resends a set of lines one by one, then resends by email log address in one more
    ''' transaction. The first list's parameter holds line IDs despite its name.
    ''' </summary>
    Public Function ResendEmail(ByVal typEmailLogLineID As List(Of Long), ByVal lstEmailLogAddressID As List(Of Long)) As Boolean
        ResendEmail = False
        Dim bSuccess As Boolean = False

        Try
            bSuccess = True
            ' Each line is resent, and its header updated, on its own. One failure does not stop
            ' the others; it only sets the flag to False.
            For Each lEmailLogLineID In typEmailLogLineID
                If Not ResendEmail(lEmailLogLineID) Then
                    bSuccess = False
                End If
            Next

            ' The address resends run as one transaction after the line loop. When this list is
            ' not empty, the flag takes that transaction's result. When both lists are empty, the
            ' method returns True.
            If lstEmailLogAddressID.Count > 0 Then
                Dim sSQL As String = ""

                sSQL = clsEmailLogLines.GetSQL_Resend_EmailLogLines_ByLogLineAddressID(lstEmailLogAddressID, _typConnection)
                bSuccess = clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)
            End If

            ResendEmail = bSuccess
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Marks one line Aborted and then updates its header's status. An aborted line is no longer
    ''' Outstanding, so CreateOutstandingEmail does not send it.
    ''' </summary>
    Public Function CancelEmail(ByVal lEmailLogLineID As Long) As Boolean
        CancelEmail = False

        Try
            ' Stops with False if the line update fails, so the header is only updated for a line
            ' that actually changed.
            If Not clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(lEmailLogLineID, LANTAVIA.Enums.EnumEmailLogDetailStatus.Aborted, _typConnection) Then Exit Function
            If Not clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(lEmailLogLineID, _typConnection) Then Exit Function

            CancelEmail = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Cancels each line in the list through the single-line overload. A failure is recorded in the
    ''' flag and the loop goes on. An empty list returns True.
    ''' </summary>
    Public Function CancelEmail(ByVal typEmailLogLineID As List(Of Long)) As Boolean
        CancelEmail = False
        Dim bSuccess As Boolean = False

        Try
            bSuccess = True
            For Each lEmailLogLineID In typEmailLogLineID
                If Not CancelEmail(lEmailLogLineID) Then
                    bSuccess = False
                End If
            Next

            CancelEmail = bSuccess
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sends every line that is currently Outstanding, one at a time. An error while loading the
    ''' lines is reported and returns False; an empty result also returns False. Each row is turned
    ''' into a line entity by its index and passed to CreateEmail. The return value holds the result
    ''' for the row just processed, so after the loop it is the result of the last row.
    ''' </summary>
    Public Function CreateOutstandingEmail() As Boolean
        CreateOutstandingEmail = False

        Try
            Dim typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines
            ' The Using block disposes the DataSet even if a row throws. The loop reads it by row
            ' index, so it has to stay open for the whole loop.
            Using dsLines As DataSet = clsEmailLogLines.GetEmailLogLinesByStatus(LANTAVIA.Enums.EnumEmailLogDetailStatus.Outstanding, _typConnection)

                With _typConnection.dbcConnector
                    ' DatasetIsEmpty answers Error, True (no rows) or False (rows present). Only
                    ' False goes on to the loop below.
                    Select Case .DatasetIsEmpty(dsLines)
                        Case LANTAVIA.Enums.TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)
                            .ClearErrorException()
                            Exit Function

                        Case LANTAVIA.Enums.TrueFalseErrorType.True
                            .ClearErrorException()
                            Exit Function
                    End Select
                End With

                ' The rows are read in the order the status query returned them, and each row is
                ' handled completely before the next one starts.
                For lCnt As Integer = 0 To dsLines.Tables(0).Rows.Count - 1
                    ' Builds the line entity from row lCnt of the DataSet. CreateEmail and the
                    ' sender classes work only with this entity, not with the row.
                    typEmailLogLine = clsEmailLogLines.Populate_EmailLogLines(dsLines, _typConnection, lCnt)

                    ' CreateEmail itself moves a failed line to Rejected, so a failure here does
                    ' not stop the loop.
                    CreateOutstandingEmail = CreateEmail(typEmailLogLine, _typConnection)

                    ' Two full collections after each email. The second one can reclaim objects
                    ' whose finalizers ran during the first. The cost is a full collection pass
                    ' per row, so it grows with the number of outstanding lines.
                    GC.Collect()
                    GC.Collect()
                Next
            End Using

            ' One more pair of collections after the DataSet has been disposed, so its memory can
            ' also be reclaimed.
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sends one log line by turning its stored TypeID back into the detail run type enum and
    ''' calling the matching sender class. Each sender returns True on success. Any False result,
    ''' including a run type that has no working sender, falls through to the rejection update at
    ''' the end. Every call in the body uses the instance's _typConnection.
    ''' </summary>
    Public Function CreateEmail(ByVal typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        CreateEmail = False

        Try
            ' GetEnum maps the stored parameter ID back to the enum, so a line keeps being sent by
            ' type even if parameter IDs differ between databases.
            Select Case clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLine.TypeID, _typConnection)
                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Consignment
                    CreateEmail = clsEmail_Consignment.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentPOD
                    CreateEmail = clsEmail_ConsignmentPOD.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PickupNotification
                    CreateEmail = clsEmail_PickupNotification.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseOrder, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseForecast
                    ' Purchase orders and purchase forecasts share one sender. The run type is
                    ' looked up again and passed in, so the sender is told which of the two it is
                    ' handling.
                    CreateEmail = clsEmail_PurchaseOrder.CreateEmail(typEmailLogLine, clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLine.TypeID, _typConnection), _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.DebtorStatement
                    CreateEmail = clsEmail_Statement.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Invoice
                    CreateEmail = clsEmail_Invoice.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Remittance
                    CreateEmail = clsEmail_RemittanceAdvice.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PalletLoad
                    CreateEmail = clsEmail_PalletLoad.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CRM_Notes
                    CreateEmail = clsEmail_CRM_Notes.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CreditorInvoice
                    CreateEmail = clsEmail_CreditorInvoice.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.SubcontractorPayment
                    CreateEmail = clsEmail_SubcontractorPayment.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderCancelled
                    CreateEmail = clsEmail_CustomerOrderCancelled.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderImportExceptions
                    CreateEmail = clsEmail_CustomerOrderImportExceptions.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.SupportNote
                    CreateEmail = clsEmail_SupportNote.CreateEmail(typEmailLogLine, _typConnection)

                ' Data wizard documents and forms share one sender. The sender receives only the
                ' line, which carries the type in TypeID.
                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.DatawizardDocument, LANTAVIA.Enums.EnumEmailLogDetailRunType.DatawizardForm
                    CreateEmail = clsEmail_DataWizard.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PreDeliveryConfirmation
                    CreateEmail = clsEmail_PreDeliveryConfirmation.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.SalesOrderQuote
                    CreateEmail = clsEmail_SalesOrderQuote.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote
                    CreateEmail = clsEmail_ProFormaInvoice_SalesQuote.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder
                    CreateEmail = clsEmail_ProFormaInvoice_SalesOrder.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderRejected
                    CreateEmail = clsEmail_RejectedCustomerOrder.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrder
                    CreateEmail = clsEmail_StockOrder.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrderQA
                    CreateEmail = clsEmail_StockOrderQA.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPreDelivery
                    CreateEmail = clsEmail_ConsignPreDelivery.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert
                    CreateEmail = clsEmail_ManifestConsignmentNonScannedAlert.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentAuditLog
                    CreateEmail = clsEmail_ConsignmentAuditLog.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentTransitAlert
                    CreateEmail = clsEmail_ConsignmentInTransitAlert.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.DocumentTemplate
                    CreateEmail = clsEmail_DocumentTemplate.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPickupInTransitAlert
                    CreateEmail = clsEmail_ConsignPickupInTransitAlert.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentInvCustSummary
                    CreateEmail = clsEmail_ConsignInvCustSummary.CreateEmail(typEmailLogLine, _typConnection)

                ' Notification lines created by NotificationsEmailLog end up here.
                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Notification
                    CreateEmail = clsEmail_Notifications.CreateEmail(typEmailLogLine, _typConnection)

                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrder
                    CreateEmail = clsEmail_CustomerOrder.CreateEmail(typEmailLogLine, _typConnection)

                ' Quote has an empty case, so CreateEmail stays False and the line is rejected
                ' below.
                Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Quote

                ' Run types with no case of their own come here, for example ManifestSPA,
                ' ManifestWithConsignments, ManifestWithoutConsignments, ConsignmentQuote and
                ' PurchaseCredit. The generic sender is used when the EXPORT_MAILING_TYPE
                ' parameter whose NumField1 equals the header's export type has FlagField5 set.
                ' Otherwise a header export type of -1 shows message clsEmailLog_9, and any other
                ' type shows clsEmailLog_8 with the type number. Both of those cases return False.
                Case Else
                    'Generic email
                    If clsParamVar.GetFlag(_typConnection, "EXPORT_MAILING_TYPE", LANTAVIA.Enums.ReturnTypes.NumField1, typEmailLogLine._HeaderEmailAndExportType, LANTAVIA.Enums.ReturnTypes.FlagField5) Then
                        CreateEmail = clsEmail_Generic.CreateEmail(typEmailLogLine, _typConnection)

                    ElseIf typEmailLogLine._HeaderEmailAndExportType = -1 Then
                        _typConnection.chlHandler.MLMsg_Handler("clsEmailLog_9")
                        CreateEmail = False
                    Else
                        _typConnection.chlHandler.MLMsg_Handler("clsEmailLog_8", MsgBoxStyle.ApplicationModal, typEmailLogLine._HeaderEmailAndExportType)
                        CreateEmail = False
                    End If

            End Select

            ' Any send failure, including a run type with no working sender, moves the line to
            ' Rejected and refreshes its header's status. Lines are picked up by the Outstanding
            ' status, so a rejected line is not tried again on the next pass. The method then
            ' returns the result of those two updates.
            If Not CreateEmail Then
                ' AndAlso skips the header update when the line update fails. The method then
                ' returns False, and the line is not marked Rejected.
                CreateEmail = clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(typEmailLogLine.ID, LANTAVIA.Enums.EnumEmailLogDetailStatus.Rejected, _typConnection) AndAlso
                              clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(typEmailLogLine.ID, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the attachment list for one log line, choosing the builder by the same detail run
    ''' type as CreateEmail. Files go under sOutputFolder, which is joined to file names by plain
    ''' concatenation and so must already end with a path separator. Quote, SupportNote and
    ''' CustomerOrderRejected have empty cases, so they get an empty list. Any exception also
    ''' returns the empty list created first. Invoices have extra steps driven by debtor settings
    ''' and by the CONSIGNMENT and INVOICE defaults.
    ''' </summary>
    Public Function GetEmailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As LANTAVIA.Entities.cls_EmailLogLines) As List(Of System.Net.Mail.Attachment)
        GetEmailAttachment = New List(Of System.Net.Mail.Attachment)

        Try
            Dim lstAttachments As New List(Of System.Net.Mail.Attachment)
            ' Same conversion from stored TypeID to enum as CreateEmail. The two methods must
            ' agree on it, so that a line's email and its attachments come from the same type.
            Dim eType As LANTAVIA.Enums.EnumEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, _typConnection)

            'Need to pass File Type to get attachments
            Dim lFileType As Integer = typEmailLogLines.NumField1

            ' True only when the consignment default asks for POD documents to be sent with
            ' invoices. It is worked out for every call, but only the Invoice case reads it.
            Dim bPODInvoice As Boolean = False

            ' Both caches are created once per process, with the connection of whichever instance
            ' gets here first. Every later instance reuses them, whatever connection it holds.
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(_typConnection, "CONSIGNMENT")
            End If

            If _typInvoiceDefaults Is Nothing Then
                _typInvoiceDefaults = New clsDefaultValueVar(_typConnection, "INVOICE")
            End If

            ' POD documents go with invoices only when EMAILPOD_WITHINVOICE holds the ID of the
            ' Yes parameter. Both sides pass through Val, so an empty setting reads as 0 and does
            ' not match a non-zero Yes ID.
            If Val(_typConsignmentDefaults.GetValue("EMAILPOD_WITHINVOICE", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                bPODInvoice = True
            End If

            ' With lets the invoice steps use .RefID and .NumField1 of the line. For invoice lines
            ' RefID is the invoice ID passed by Invoice.EmailInvoice.
            With typEmailLogLines
                Select Case eType
                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Consignment
                        ' Consignment lines carry the consignment email type in NumField1; the
                        ' builder gets the whole line to read it.
                        lstAttachments = clsEmail_Consignment.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentPOD
                        lstAttachments = clsEmail_ConsignmentPOD.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Invoice
                        ' The invoice's own document comes first. Every later invoice step adds to
                        ' this list or replaces it with a longer one.
                        lstAttachments = clsEmail_Invoice.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                        ' For WMS invoices with POD-with-invoice switched on,
                        ' GetPODInvoiceAttachments receives the list built so far and returns it
                        ' with the POD files added. The file type is passed through to it.
                        If lFileType = eInvoiceRunType.WMS_Invoice And bPODInvoice = True Then
                            'Just passing the fact that a connoteAndInv doc. is attached, doesn't matter which one
                            lstAttachments = clsEmail_ConsignmentPOD.GetPODInvoiceAttachments(.RefID, sOutputFolder, lstAttachments, _typConnection, lFileType)
                        End If

                        ' The same POD step for consignment invoices. Because a file type matches
                        ' at most one of the two checks, POD files are added at most once.
                        If lFileType = eInvoiceRunType.ConsignmentInvoice And bPODInvoice = True Then
                            'Just passing the fact that a connoteAndInv doc. is attached, doesn't matter which one
                            lstAttachments = clsEmail_ConsignmentPOD.GetPODInvoiceAttachments(.RefID, sOutputFolder, lstAttachments, _typConnection, lFileType)
                        End If

                        'If Yes. will attach the consignment listing
                        If clsDebtor.AttachConsignmentListWithInvoiceForEmailing(.RefID, _typConnection) Then
                            Dim sScreenName As String = ""
                            Dim sFileName As String = ""
                            Dim eReportItem As LANTAVIA.Enums.enumLANTAVIAFormsReportItem

                            ' Only ConsignmentInvoice and WarehouseInvoice set a file name. For
                            ' any other invoice run type sFileName stays empty, and the listing
                            ' step below is skipped.
                            Select Case CType(.NumField1, eInvoiceRunType)
                                Case eInvoiceRunType.ConsignmentInvoice
                                    sScreenName = "frmConsignmentInvoice_ConsignmentListing"
                                    ' The file name is a language message filled with the invoice
                                    ' number, so it follows that message's text. Each such call
                                    ' fetches the invoice header again.
                                    sFileName = _typConnection.chlHandler.GetMLMessage("ConsignmentInvoice_CosignmentListFileName", clsInvoiceHeader.GetFMS_InvoiceHeader(.RefID, _typConnection).InvoiceNo)
                                    eReportItem = LANTAVIA.Enums.enumLANTAVIAFormsReportItem.clsEmail_Invoice_ConsignmentListing

                                Case eInvoiceRunType.WarehouseInvoice
                                    sScreenName = "frmWarehouseInvoice_FileAttachment"
                                    sFileName = _typConnection.chlHandler.GetMLMessage("WarehouseInvoice_AttachmentFileName", clsInvoiceHeader.GetFMS_InvoiceHeader(.RefID, _typConnection).InvoiceNo)
                                    eReportItem = LANTAVIA.Enums.enumLANTAVIAFormsReportItem.clsEmail_Invoice_WMSAttachment

                            End Select

                            ' An empty file name means the invoice run type had no listing screen,
                            ' so nothing is attached here.
                            If sFileName <> "" Then
                                ' A report ID above 0, configured for the debtor and this report
                                ' item, turns the listing into an in-memory export built by
                                ' BuildDWZreport. Otherwise the screen named above writes a file
                                ' into the output folder.
                                Dim lMELNEREXReportID As Long = clsDebtorDocumentFormat.GetInvoiceDocumentReportID(.RefID, eReportItem, _typConnection)
                                If lMELNEREXReportID > 0 Then
                                    BuildDWZreport(lMELNEREXReportID, .RefID, sFileName, lstAttachments)
                                Else
                                    ' The file is attached only when CreateAttachment reports that
                                    ' it produced it. A failure adds nothing and raises no error
                                    ' here.
                                    If clsInvoiceAttachment.CreateAttachment(.RefID, sOutputFolder & sFileName, sScreenName, _typConnection) Then
                                        lstAttachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                                    End If
                                End If
                            End If

                            'Additional attachments for the warehouse Invoice
                            If CType(.NumField1, eInvoiceRunType) = eInvoiceRunType.WarehouseInvoice Then
                                ' The storage attachment depends on its own INVOICE default being
                                ' Yes. It is checked separately from the stock-order one below,
                                ' and it reuses sScreenName and sFileName.
                                If Val(_typInvoiceDefaults.GetValue("WMS_INVOICE_STORAGE_ATTACHMENT", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                                    sScreenName = "frmWarehouseInvoice_Storage_FileAttachment"
                                    sFileName = _typConnection.chlHandler.GetMLMessage("WarehouseInvoice_Storage_AttachmentFileName", clsInvoiceHeader.GetFMS_InvoiceHeader(.RefID, _typConnection).InvoiceNo)

                                    If clsInvoiceAttachment.CreateAttachment(.RefID, sOutputFolder & sFileName, sScreenName, _typConnection) Then
                                        lstAttachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                                    End If
                                End If
                                ' The stock-order attachment is added after the storage one when
                                ' its INVOICE default is Yes, so with both on the list gains two
                                ' files in that order.
                                If Val(_typInvoiceDefaults.GetValue("WMS_INVOICE_STOCKORDER_ATTACHMENT", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                                    sScreenName = "frmWarehouseInvoice_StockOrders_FileAttachment"
                                    sFileName = _typConnection.chlHandler.GetMLMessage("WarehouseInvoice_StockOrder_AttachmentFileName", clsInvoiceHeader.GetFMS_InvoiceHeader(.RefID, _typConnection).InvoiceNo)

                                    If clsInvoiceAttachment.CreateAttachment(.RefID, sOutputFolder & sFileName, sScreenName, _typConnection) Then
                                        lstAttachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                                    End If
                                End If
                            End If

                        End If


                        ' Checked for every invoice, whatever its run type and whether or not the
                        ' consignment listing was added.
                        If clsDebtor.AttachInvoiceSummaryWithInvoiceForEmailing(.RefID, _typConnection) Then
                            Dim sFileName As String = _typConnection.chlHandler.GetMLMessage("InvoiceSummary_AttachmentFileName", clsInvoiceHeader.GetFMS_InvoiceHeader(.RefID, _typConnection).InvoiceNo)

                            ' The summary statement is printed to a file in the output folder and
                            ' attached only when printing succeeds.
                            If clsEmail_Invoice.PrintSingleInvoice(.RefID, LANTAVIA.Enums.enumLANTAVIAFormsReportItem.clsInvoice_SummaryStatement, sOutputFolder, sFileName, _typConnection) Then
                                lstAttachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                            End If
                        End If

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseOrder, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseForecast
                        lstAttachments = clsEmail_PurchaseOrder.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.DebtorStatement
                        lstAttachments = clsEmail_Statement.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Remittance
                        ' The remittance builder takes no output folder, so where it writes any
                        ' file is decided inside that class.
                        lstAttachments = clsEmail_RemittanceAdvice.GetMailAttachment(typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PalletLoad
                        lstAttachments = clsEmail_PalletLoad.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CreditorInvoice
                        lstAttachments = clsEmail_CreditorInvoice.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.DatawizardDocument, LANTAVIA.Enums.EnumEmailLogDetailRunType.DatawizardForm
                        ' The builder instance is disposed as soon as the Using block ends. The
                        ' list it returned stays with the caller.
                        Using objEmail_DataWizard As New clsEmail_DataWizard
                            lstAttachments = objEmail_DataWizard.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PreDeliveryConfirmation
                        Using objEmail_PreDeliveryConfirmation As New clsEmail_PreDeliveryConfirmation
                            lstAttachments = objEmail_PreDeliveryConfirmation.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.PickupNotification
                        Using objEmail_PickupNotification As New clsEmail_PickupNotification
                            lstAttachments = objEmail_PickupNotification.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderImportExceptions
                        Using objEmail_CustomerOrderImportExceptions As New clsEmail_CustomerOrderImportExceptions
                            lstAttachments = objEmail_CustomerOrderImportExceptions.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.SalesOrderQuote
                        lstAttachments = clsEmail_SalesOrderQuote.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote
                        lstAttachments = clsEmail_ProFormaInvoice_SalesQuote.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder
                        lstAttachments = clsEmail_ProFormaInvoice_SalesOrder.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrder
                        lstAttachments = clsEmail_StockOrder.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrderQA
                        Using objEmail_StockOrderQA As New clsEmail_StockOrderQA
                            lstAttachments = objEmail_StockOrderQA.GetMailAttachments(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPreDelivery
                        Using objEmail_ConsignPreDelivery As New clsEmail_ConsignPreDelivery
                            lstAttachments = objEmail_ConsignPreDelivery.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert
                        Using objEmail_ManifestConsignmentNonScannedAlert As New clsEmail_ManifestConsignmentNonScannedAlert
                            lstAttachments = objEmail_ManifestConsignmentNonScannedAlert.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentAuditLog
                        Using objEmail_ConsignmentAuditLog As New clsEmail_ConsignmentAuditLog
                            lstAttachments = objEmail_ConsignmentAuditLog.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentTransitAlert
                        Using objEmail_ConsignmentInTransitAlert As New clsEmail_ConsignmentInTransitAlert
                            lstAttachments = objEmail_ConsignmentInTransitAlert.GetMailAttachments(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPickupInTransitAlert
                        Using objEmail_ConsignPickupInTransitAlert As New clsEmail_ConsignPickupInTransitAlert
                            lstAttachments = objEmail_ConsignPickupInTransitAlert.GetMailAttachments(typEmailLogLines, _typConnection)
                        End Using

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestWithConsignments
                        ' The builder for manifests with consignments writes under the output
                        ' folder. CreateEmail has no case for this type, so it is sent through the
                        ' generic branch.
                        lstAttachments = clsEmail_Manifest.GetMailAttachments(sOutputFolder, typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrder
                        ' The customer order builder gets no output folder.
                        lstAttachments = clsEmail_CustomerOrder.GetMailAttachments(typEmailLogLines, _typConnection)

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Notification
                        Using objNotificationsEmail As New clsEmail_Notifications
                            If lstAttachments Is Nothing Then
                                lstAttachments = New List(Of System.Net.Mail.Attachment)
                            End If
                            ' The notification builder receives the output folder and Nothing as
                            ' its last argument. Its result replaces the list prepared on the
                            ' lines above.
                            lstAttachments = objNotificationsEmail.GetNotificationMailAttachment(typEmailLogLines, _typConnection, sOutputFolder, Nothing)
                        End Using

                    ' Quote, SupportNote and CustomerOrderRejected have no attachment step, so the
                    ' list stays empty.
                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.Quote

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.SupportNote

                    Case LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderRejected

                    ' Uses the same EXPORT_MAILING_TYPE and FlagField5 test as CreateEmail, so a
                    ' line that CreateEmail sends through the generic sender gets its attachments
                    ' from the generic builder. Otherwise only a debug line is written, and the
                    ' empty list is returned.
                    Case Else
                        'generic email, directly go to attachment
                        If clsParamVar.GetFlag(_typConnection, "EXPORT_MAILING_TYPE", LANTAVIA.Enums.ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, LANTAVIA.Enums.ReturnTypes.FlagField5) Then
                            Using clsEmail_GenericAttachment As New clsEmail_Generic
                                lstAttachments = clsEmail_GenericAttachment.GetMailAttachments(typEmailLogLines, _typConnection, sOutputFolder)
                            End Using
                        Else
                            clsCommonFunctions.DebugWriteline("System failed to get email attachment for EmailLogDetailRunType")
                        End If
                End Select

            End With

            ' Anything reaching this point is returned, including a list one of the builders
            ' supplied.
            GetEmailAttachment = lstAttachments
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Runs after both a normal return and an exception, so every call ends with two full
            ' collections.
            GC.Collect()
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Exports the configured report for one invoice as an Excel attachment and appends it to
    ''' typAttachments. The caller keeps using that list, so it sees the addition. The method
    ''' returns without adding anything when the report is not found (ID 0) or the export fails.
    ''' Errors are reported, not thrown.
    ''' </summary>
    Private Sub BuildDWZreport(ByVal lMELNEREXReportID As Long, ByVal lInvoiceID As Long, ByVal sFileName As String, ByVal typAttachments As List(Of System.Net.Mail.Attachment))
        Try
            Dim typReport As cls_MELNEREX_Report
            Dim sSQLWhere As String = ""
            Dim sContentType As String = ""
            Dim bInvoiceIDExist As Boolean = False
            ' This stream becomes the attachment's content and is not closed by this method. It
            ' must stay open until the message has been sent.
            Dim msExportFile As New IO.MemoryStream
            Dim eAttachmentType As eEmailAttachFileType

            ' An ID of 0 on the returned report means none was found, and the method leaves with
            ' nothing added.
            typReport = clsMELNEREX_Report.GetMELNEREXReport(lMELNEREXReportID, _typConnection)
            If typReport.ID = 0 Then Exit Sub

            ' The column name is compared in lower case, so InvoiceID, INVOICEID and invoiceid all
            ' match. The loop stops at the first match.
            For Each typMELNEREXColumn In typReport.MELNEREXReportColumns
                If typMELNEREXColumn.ColumnName.ToLower = "invoiceid" Then bInvoiceIDExist = True : Exit For
            Next

            ' For invoice 5021 the filter is WHERE InvoiceID = 5021 when the report has that
            ' column, and WHERE ID = 5021 otherwise. The ID is a Long, so only digits enter the
            ' SQL text.
            If bInvoiceIDExist Then
                sSQLWhere = "WHERE InvoiceID = " & lInvoiceID
            Else
                sSQLWhere = "WHERE ID = " & lInvoiceID
            End If

            ' The attachment is always Excel, whatever output the report is set up for elsewhere.
            eAttachmentType = eEmailAttachFileType.Excel

            Using objMELNEREXCommon As New clsMELNEREX_Common(_typConnection)
                ' BuildExportDocument fills the memory stream and the content type string. The
                ' Using block disposes the export helper but not the stream, which is declared
                ' outside it.
                If Not objMELNEREXCommon.BuildExportDocument(typReport, eAttachmentType, msExportFile, sFileName, sContentType, sSQLWhere) Then Exit Sub
            End Using

            ' System.Net.Mime.ContentType parses the MIME string and throws for an empty or
            ' malformed one; the Catch below reports that. Setting Name gives the attachment its
            ' file name.
            Dim typContentType As New System.Net.Mime.ContentType(sContentType)
            typContentType.Name = sFileName

            Dim typAttachment As System.Net.Mail.Attachment

            'Do not dispose msExportfile
            msExportFile.Position = 0
            ' The stream is rewound so the attachment reads the export from its first byte.
            ' Attachment keeps the stream itself, and disposing the attachment later closes it.
            typAttachment = New System.Net.Mail.Attachment(msExportFile, typContentType)

            ' Added to the caller's list, which is how the attachment reaches GetEmailAttachment's
            ' result.
            typAttachments.Add(typAttachment)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch is empty, so Dispose releases nothing. The class holds only a
        ' reference to the connection, and it does not dispose that connection.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' No Finalize override is shown in this class, so this call only follows the standard
        ' disposable pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Embedded classes"

#Region "Invoice"
    ''' <summary>
    ''' Invoice EmailLog
    ''' </summary>
    Public Class Invoice
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        ''' <summary>
        ''' Connection from the constructor, passed to every CreateEmailLog call this class makes.
        ''' </summary>
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one invoice email. The invoice ID is the line's RefID and the invoice number its
        ''' RefNo. The Invoice export type must have an email template, or nothing is queued and
        ''' False is returned. The four empty slots leave NumField1, NumField2, the body and
        ''' bWithinTxn at their defaults.
        ''' </summary>
        Public Function EmailInvoice(ByVal lInvoiceID As Long, Optional ByVal sInvoiceNo As String = "") As Boolean
            EmailInvoice = False

            Try
                EmailInvoice = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Invoice, lInvoiceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.Invoice, sInvoiceNo, , , , , LANTAVIA.Enums.EnumEmailAndExportType.Invoice)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Queues many invoices under one header through the private list overload, which does not
        ''' check the template. The three empty slots leave the reference number, NumField1 and the
        ''' header message blank before the Invoice export type.
        ''' </summary>
        Public Function EmailInvoice(ByVal lstInvoiceID As List(Of Long)) As Boolean
            EmailInvoice = False

            Try
                EmailInvoice = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Invoice, lstInvoiceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.Invoice, , , , LANTAVIA.Enums.EnumEmailAndExportType.Invoice)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Queues one customer summary for an invoice, using the ConsignmentInvoiceSummary run
        ''' types. The Consignment_InvoiceCustSummary export type must have a template. The invoice
        ''' number becomes RefNo.
        ''' </summary>
        Public Function EmailInvoiceCustSummary(ByVal lInvoiceID As Long, Optional ByVal sInvoiceNo As String = "") As Boolean
            EmailInvoiceCustSummary = False

            Try
                EmailInvoiceCustSummary = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ConsignmentInvoiceSummary, lInvoiceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentInvCustSummary, sInvoiceNo, , , , , LANTAVIA.Enums.EnumEmailAndExportType.Consignment_InvoiceCustSummary)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form of the customer summary. One header holds a line per invoice ID, and the
        ''' export type is stored on the header without a template check.
        ''' </summary>
        Public Function EmailInvoiceCustSummary(ByVal lstInvoiceID As List(Of Long)) As Boolean
            EmailInvoiceCustSummary = False

            Try
                EmailInvoiceCustSummary = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ConsignmentInvoiceSummary, lstInvoiceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentInvCustSummary, , , , LANTAVIA.Enums.EnumEmailAndExportType.Consignment_InvoiceCustSummary)

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' As in the outer class, Dispose only sets the flag; there is nothing to release.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Debtor Statement"
    ''' <summary>
    ''' DebtorStatement EmailLog
    ''' </summary>
    Public Class DebtorStatement
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        ''' <summary>
        ''' Connection from the constructor. Both statement methods pass it to CreateEmailLog.
        ''' </summary>
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one debtor statement. The debtor ID is RefID, the GL period text is RefNo and the
        ''' GL period ID is NumField1. No export type is given, so no template check is made.
        ''' </summary>
        Public Function EmailDebtorStatement(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long, Optional ByVal sGLPeriod As String = "") As Boolean
            EmailDebtorStatement = False

            Try
                EmailDebtorStatement = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.DebtorStatement, lDebtorID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.DebtorStatement, sGLPeriod, lGLPeriodID)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Queues statements for many debtors under one header. Every line gets the same GL period
        ''' ID in NumField1 and no RefNo. sEmailText becomes the header's email message, the only
        ''' message set anywhere in this class.
        ''' </summary>
        Public Function EmailDebtorStatement(ByVal lstDebtorID As List(Of Long), ByVal lGLPeriodID As Long, Optional ByVal sEmailText As String = "") As Boolean
            EmailDebtorStatement = False

            Try
                EmailDebtorStatement = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.DebtorStatement, lstDebtorID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.DebtorStatement, , lGLPeriodID, sEmailText)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region


        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Consignment"
    ''' <summary>
    ''' Consignment EmailLog
    ''' </summary>
    Public Class Consignment
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        ''' <summary>
        ''' Connection from the constructor, used for both consignment methods.
        ''' </summary>
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one consignment email. The consignment email type is mapped to an
        ''' email-and-export type, whose template must exist when that type is above 0. The email
        ''' type itself is stored in NumField1 and the consignment number in RefNo. With bWithinTxn
        ''' the log joins the caller's open transaction.
        ''' </summary>
        Public Function EmailConsignment(ByVal lConsignmentID As Long, ByVal eType As LANTAVIA.Enums.EnumConsignmentEmailType, Optional ByVal sConsignmentNo As String = "", Optional ByVal bWithinTxn As Boolean = False) As Boolean
            EmailConsignment = False

            Dim eExportMailType As LANTAVIA.Enums.EnumEmailAndExportType

            Try
                ' Depot and surcharge manifests share the depot export type. An email type with no
                ' case leaves eExportMailType at 0, so CreateEmailLog skips the template check for
                ' it.
                Select Case eType
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Manifest
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_Manifest
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Depot_Manifest, LANTAVIA.Enums.EnumConsignmentEmailType.Surcharge_Manifest
                        'Not Managed as of 7/2/2013 Depot DWN cell on Manifest Summary Screen
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_Depot_Manifest
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Transfer_Manifest
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_MainDepot_Manifest
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.SenderInstructions
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_SenderInstructions
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Receipt
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_Receipt
                End Select

                ' The two empty slots leave NumField2 and the body at their defaults before
                ' bWithinTxn and the mapped export type.
                EmailConsignment = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment, lConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.Consignment, sConsignmentNo, eType, , , bWithinTxn, eExportMailType)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form. The email type is mapped the same way, and one header holds a line per
        ''' consignment, each with the email type in NumField1. The private overload stores the
        ''' export type but does not check its template.
        ''' </summary>
        Public Function EmailConsignment(ByVal typConsignmentID As List(Of Long), ByVal eType As LANTAVIA.Enums.EnumConsignmentEmailType) As Boolean
            EmailConsignment = False

            Dim eExportMailType As LANTAVIA.Enums.EnumEmailAndExportType

            Try
                Select Case eType
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Manifest
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_Manifest
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Depot_Manifest, LANTAVIA.Enums.EnumConsignmentEmailType.Surcharge_Manifest
                        'Not Managed as of 7/2/2013 Depot DWN cell on Manifest Summary Screen
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_Depot_Manifest
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Transfer_Manifest
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_MainDepot_Manifest
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.SenderInstructions
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_SenderInstructions
                    Case LANTAVIA.Enums.EnumConsignmentEmailType.Receipt
                        eExportMailType = LANTAVIA.Enums.EnumEmailAndExportType.Consignment_Receipt
                End Select

                ' The slot after the detail run type (the reference number) is left empty, so
                ' every line has no RefNo.
                EmailConsignment = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment, typConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.Consignment, , eType, , eExportMailType)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Consignment POD"
    ''' <summary>
    ''' Consignment POD EmailLog
    ''' </summary>
    Public Class ConsignmentPOD
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one POD email for a consignment. NumField1 holds the ConsignmentPOD detail run
        ''' type value itself, and the consignment number goes in RefNo. No export type is given, so
        ''' no template check.
        ''' </summary>
        Public Function EmailConsignmentPOD(ByVal lConsignmentID As Long, Optional ByVal sConsignmentNo As String = "") As Boolean
            EmailConsignmentPOD = False

            Try
                EmailConsignmentPOD = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment_POD, lConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentPOD, sConsignmentNo, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentPOD)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' POD emails for many consignments under one header. Each line carries the same
        ''' ConsignmentPOD value in NumField1 and no RefNo.
        ''' </summary>
        Public Function EmailConsignmentPOD(ByVal typConsignmentID As List(Of Long)) As Boolean
            EmailConsignmentPOD = False

            Try
                EmailConsignmentPOD = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment_POD, typConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentPOD, , LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentPOD)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Consignment Audit Log"
    ''' <summary>
    ''' Consignment Audit Log EmailLog
    ''' </summary>
    Public Class ConsignmentAuditLog
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues the audit-log email for one manifest queue entry. The entry's ID is both RefID
        ''' and RefNo, and NumField1 holds the ConsignmentAuditLog run type value.
        ''' </summary>
        Public Function EmailConsignmentAuditLog(ByVal lManifestQueueID As Long) As Boolean
            EmailConsignmentAuditLog = False

            ' The implicit Long-to-String conversion makes the ID its own reference number: 4087
            ' becomes "4087".
            Dim sManifestQueueNo As String = lManifestQueueID

            Try
                EmailConsignmentAuditLog = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment_AuditLog, lManifestQueueID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentAuditLog, sManifestQueueNo, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentAuditLog)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Manifest Non Scanned Alert"
    ''' <summary>
    ''' Consignment Non scan Alert EmailLog
    ''' </summary>
    Public Class ManifestNonScannedAlert
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one non-scanned alert with the manifest ID as RefID, no RefNo, and the run type
        ''' value in NumField1.
        ''' </summary>
        Public Function EmailConsignmentNonScannedAlert(ByVal lManifestID As Long) As Boolean
            EmailConsignmentNonScannedAlert = False

            Try
                EmailConsignmentNonScannedAlert = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment_NonScanAlert, lManifestID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert, , LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form: one header, with a line per ID in the list, each carrying the same NumField1
        ''' value.
        ''' </summary>
        Public Function EmailConsignmentNonScannedAlert(ByVal typConsignmentID As List(Of Long)) As Boolean
            EmailConsignmentNonScannedAlert = False

            Try
                EmailConsignmentNonScannedAlert = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Consignment_NonScanAlert, typConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert, , LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Consignment InTransit Alert"
    ''' <summary>
    ''' Consignment InTransit Alert EmailLog
    ''' </summary>
    Public Class ConsignmentInTransitAlert
        Implements IDisposable

        ''' <summary>
        ''' -1 means the client preference has not been read yet.
        ''' IsClientPref_ConsignmentInTransitAlert replaces it with the preference's default ID on
        ''' first use.
        ''' </summary>
        Private _lClientPref_ConsignmentInTransitAlert As Long = -1
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Alerts the consignments from a list of details that are in the chosen manifest status
        ''' and on delivery lines. The preference check runs once here and again inside each single
        ''' call, which then uses the cached value.
        ''' </summary>
        Public Function EmailConsignmentInTransitAlert(ByVal lstConsignmentDetails As List(Of LANTAVIA.Entities.cls_ConsignmentDetails)) As Boolean
            EmailConsignmentInTransitAlert = False

            'Client Pref Check
            If Not IsClientPref_ConsignmentInTransitAlert() Then Exit Function

            Try
                ' ID of the MANIFEST_STATUS parameter whose NumField1 is 1. Only details whose
                ' ManifestStatusID equals it are alerted.
                Dim lManifestStatusIn As Long = clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", 1, LANTAVIA.Enums.ReturnTypes.NumField1)

                ' Where keeps the details in that status whose manifest line type is Delivery.
                ' Each match goes through the single-consignment overload, which also applies the
                ' recipient check, so a match does not always produce a log.
                For Each _ConsignmentDetail In lstConsignmentDetails.Where(Function(f) f.ManifestStatusID = lManifestStatusIn And f.ManifestLineType = e_ManifestType.Delivery)
                    EmailConsignmentInTransitAlert(_ConsignmentDetail.ConsignmentID)
                Next

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Alerts each consignment ID in turn through the single overload. Each one gets its own
        ''' header and transaction, and one failure does not stop the rest.
        ''' </summary>
        Public Function EmailConsignmentInTransitAlert(ByVal lstConsignmentIDs As List(Of Long)) As Boolean
            EmailConsignmentInTransitAlert = False

            'Client Pref Check
            If Not IsClientPref_ConsignmentInTransitAlert() Then Exit Function

            Try
                For Each lConsignmentID In lstConsignmentIDs
                    EmailConsignmentInTransitAlert(lConsignmentID)
                Next

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Alerts every distinct consignment on the manifest's lines whose ManifestType is 3. A
        ''' load error is reported and returns False. An empty result and a completed pass both
        ''' return True.
        ''' </summary>
        Public Function EmailManifestConsignmentsInTransitAlert(ByVal lManifestID As Long) As Boolean
            EmailManifestConsignmentsInTransitAlert = False

            'Client Pref Check
            If Not IsClientPref_ConsignmentInTransitAlert() Then Exit Function

            Try

                Dim sSQL As String = ""
                ' DISTINCT stops a consignment that appears on several lines of the manifest from
                ' being alerted more than once. The manifest ID is a Long, so only digits enter
                ' the SQL text.
                sSQL = " SELECT DISTINCT ConsignmentID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID & " AND ManifestType = " & 3
                Dim dsConsignmentIDs As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
                ' Error, True (empty) and False (rows) are the three answers. An empty result
                ' drops through to the True assignment after the Select.
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsConsignmentIDs)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Exit Function

                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        For Each row As DataRow In dsConsignmentIDs.Tables(0).Rows
                            EmailConsignmentInTransitAlert(CLng(row("ConsignmentID")))
                        Next
                        EmailManifestConsignmentsInTransitAlert = True
                        Exit Function
                End Select

                EmailManifestConsignmentsInTransitAlert = True
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Queues one in-transit alert for a consignment's receiver, only if the preference is Yes
        ''' and the receiver has an address of the template's email type. The line carries the run
        ''' type value in NumField1, and the export type is
        ''' ConsignmentInTransitAlert_DeliveryDriver, so the template must also exist.
        ''' </summary>
        Public Function EmailConsignmentInTransitAlert(ByVal lConsignmentID As Long) As Boolean
            EmailConsignmentInTransitAlert = False

            Dim lReceiverID As Long = 0

            Try
                ' Repeated here so a direct call on this overload is also governed by the
                ' preference. The value is cached, so the repeat costs nothing after the first
                ' call.
                If Not IsClientPref_ConsignmentInTransitAlert() Then Exit Function

                ' Only ReceiverID is taken from the loaded consignment.
                lReceiverID = clsConsignment.GetConsignment(lConsignmentID, _typConnection, True, False).ReceiverID

                ' The template is fetched for this export type and consignment. Its
                ' ReceiverEmailTypeID selects which of the receiver's addresses count.
                Dim typEmailDocumentTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.ConsignmentInTransitAlert_DeliveryDriver, lConsignmentID, _typConnection)

                ' With no address of that type the method returns False and writes nothing. With
                ' one or more, the result is that of CreateEmailLog.
                If clsEmail.GetReceiverEmail(LANTAVIA.Enums.ReferenceType.SenderReceiver, lReceiverID, typEmailDocumentTemplate.ReceiverEmailTypeID, _typConnection).Count > 0 Then
                    EmailConsignmentInTransitAlert = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ConsignTransitAlert, lConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentTransitAlert, , LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentTransitAlert, , , , LANTAVIA.Enums.EnumEmailAndExportType.ConsignmentInTransitAlert_DeliveryDriver)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' The first call on an instance reads the CONSIGNMENT_IN_TRANSIT_ALERT client preference
        ''' default ID. Later calls reuse it, so a changed preference is seen only by new instances.
        ''' The result is True only when that ID equals the Yes parameter ID.
        ''' </summary>
        Public Function IsClientPref_ConsignmentInTransitAlert() As Boolean
            If _lClientPref_ConsignmentInTransitAlert = -1 Then
                _lClientPref_ConsignmentInTransitAlert = clsClientPreferences.GetClientPrefDefaultID("CONSIGNMENT_IN_TRANSIT_ALERT", _typConnection)
            End If
            Return _lClientPref_ConsignmentInTransitAlert = clsYesNoVar.Yes(_typConnection)
        End Function


#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Quote"
    ''' <summary>
    ''' Quote EmailLog
    ''' </summary>
    Public Class Consignment_Quote
        Implements IDisposable
        ''' <summary>
        ''' Connection from the constructor. It is the only field set outside the dispose region.
        ''' </summary>
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues one quote email with the quote ID as RefID and no export type. CreateEmail has no
        ''' case for ConsignmentQuote, so sending goes through its generic branch.
        ''' </summary>
        Public Function EmailConsignment_Quote(ByVal lConsignmentQuoteID As Long) As Boolean
            EmailConsignment_Quote = False

            Try
                EmailConsignment_Quote = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ConsignmentQuote, lConsignmentQuoteID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignmentQuote)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Dispose only sets the flag here too.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
#End Region

#Region "Manifest With Consignments"
    ''' <summary>
    ''' Manifest With Consignments EmailLog
    ''' </summary>
    Public Class ManifestWithConsignments
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues the manifest-with-consignments email. The ManifestConsignmentDocket export type
        ''' must have a template. The manifest number becomes RefNo.
        ''' </summary>
        Public Function EmailManifestWithConsignment(ByVal lManifestID As Long, Optional ByVal sManifestNumber As String = "") As Boolean
            EmailManifestWithConsignment = False

            Try
                EmailManifestWithConsignment = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ManifestWithConsignments, lManifestID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestWithConsignments, sManifestNumber, , , , , LANTAVIA.Enums.EnumEmailAndExportType.ManifestConsignmentDocket)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Manifest Without Consignments"
    ''' <summary>
    ''' Manifest Without Consignments EmailLog
    ''' </summary>
    Public Class ManifestWithoutConsignments
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues the manifest email without consignments. The ManifestDocket_WithoutCN export type
        ''' must have a template. CreateEmail sends this type through its generic branch.
        ''' </summary>
        Public Function EmailManifestWithoutConsignments(ByVal lManifestID As Long, Optional ByVal sManifestNumber As String = "") As Boolean
            EmailManifestWithoutConsignments = False

            Try
                EmailManifestWithoutConsignments = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ManifestWithoutConsignments, lManifestID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestWithoutConsignments, sManifestNumber, , , , , LANTAVIA.Enums.EnumEmailAndExportType.ManifestDocket_WithoutCN)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Manifest SPA"
    ''' <summary>
    ''' Manifest SPA EmailLog
    ''' </summary>
    Public Class ManifestSPA
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Sets the manifest's SPA-emailed flag, then queues the SPA email. The method returns the
        ''' result of CreateEmailLog, and the ManifestSPA export type must have a template.
        ''' </summary>
        Public Function EmailManifestSPA(ByVal lManifestID As Long, Optional ByVal sManifestNumber As String = "") As Boolean
            EmailManifestSPA = False

            Try
                'Update Manifest and set EmailedSpa to Now
                Dim sSQL As String = ""

                sSQL = clsManifestInvoicingFunction.GetSQL_UpdateManifestSPAEmailedFlag(lManifestID, _typConnection)
                ' The flag update runs in its own begin/execute/commit-or-rollback sequence and is
                ' finished before the log is queued, so it is not part of the log's transaction.
                _typConnection.dbcConnector.BeginTransaction()
                EmailManifestSPA = _typConnection.dbcConnector.ExecTransaction(sSQL)

                ' Commit after a successful execute, otherwise roll back. Either way the method
                ' goes on to queue the log.
                If EmailManifestSPA = True Then
                    EmailManifestSPA = _typConnection.dbcConnector.CommitTransaction()
                Else
                    EmailManifestSPA = _typConnection.dbcConnector.RollbackTransaction()
                End If

                ' The result is reassigned here, so the caller sees only whether the log was
                ' queued.
                EmailManifestSPA = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ManifestSPA, lManifestID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ManifestSPA, sManifestNumber, , , , , LANTAVIA.Enums.EnumEmailAndExportType.ManifestSPA)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Consignment Pickup InTransit Alert"
    ''' <summary>
    ''' Consignment Pickup InTransit Alert EmailLog
    ''' </summary>
    Public Class ConsignmentPickupInTransitAlert
        Implements IDisposable

        ''' <summary>
        ''' -1 means the pickup preference has not been read yet. It is cached per instance, like
        ''' the delivery alert's.
        ''' </summary>
        Private _lClientPref_ConsignmentPickupInTransitAlert As Long = -1
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Alerts consignments from a list of details that are in the chosen manifest status and on
        ''' collection lines. Each match goes through the single-consignment overload and its
        ''' sender-address check.
        ''' </summary>
        Public Function EmailConsignmentPickupInTransitAlert(ByVal lstConsignmentDetails As List(Of LANTAVIA.Entities.cls_ConsignmentDetails)) As Boolean
            EmailConsignmentPickupInTransitAlert = False

            'Client Pref Check
            If Not IsClientPref_ConsignmentPickupInTransitAlert() Then Exit Function

            Try
                ' Same MANIFEST_STATUS lookup (NumField1 = 1) as the delivery alert, so both
                ' alerts fire for details in the same status.
                Dim lManifestStatusIn As Long = clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", 1, LANTAVIA.Enums.ReturnTypes.NumField1)

                ' Written as an If inside the loop rather than a Where. The filter is the same
                ' shape as the delivery one, but with Collection lines.
                For Each _ConsignmentDetail In lstConsignmentDetails
                    If _ConsignmentDetail.ManifestStatusID = lManifestStatusIn And _ConsignmentDetail.ManifestLineType = e_ManifestType.Collection Then
                        EmailConsignmentPickupInTransitAlert(_ConsignmentDetail.ConsignmentID)
                    End If
                Next

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Alerts each consignment ID through the single overload. Each one gets its own header and
        ''' transaction.
        ''' </summary>
        Public Function EmailConsignmentPickupInTransitAlert(ByVal lstConsignmentIDs As List(Of Long)) As Boolean
            EmailConsignmentPickupInTransitAlert = False

            'Client Pref Check
            If Not IsClientPref_ConsignmentPickupInTransitAlert() Then Exit Function

            Try
                For Each lConsignmentID In lstConsignmentIDs
                    EmailConsignmentPickupInTransitAlert(lConsignmentID)
                Next

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Alerts every distinct consignment on the manifest's lines whose ManifestType is 1.
        ''' DISTINCT keeps a consignment on several lines from being alerted more than once.
        ''' </summary>
        Public Function EmailManifestConsignmentPickupsInTransitAlert(ByVal lManifestID As Long) As Boolean
            EmailManifestConsignmentPickupsInTransitAlert = False

            'Client Pref Check
            If Not IsClientPref_ConsignmentPickupInTransitAlert() Then Exit Function

            Try
                Dim sSQL As String = ""
                sSQL = " SELECT DISTINCT ConsignmentID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID & " AND ManifestType = " & 1
                Dim dsConsignmentIDs As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
                ' A load error is reported and returns False. An empty result reaches the
                ' assignment after the Select and returns True.
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsConsignmentIDs)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Exit Function

                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        For Each row As DataRow In dsConsignmentIDs.Tables(0).Rows
                            EmailConsignmentPickupInTransitAlert(CLng(row("ConsignmentID")))
                        Next
                        Exit Function
                End Select

                EmailManifestConsignmentPickupsInTransitAlert = True
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Queues one pickup alert for the consignment's sender, only when the preference is Yes
        ''' and the sender has an address of the template's email type. The
        ''' Consignment_PickupInTransitAlert export type must have a template.
        ''' </summary>
        Public Function EmailConsignmentPickupInTransitAlert(ByVal lConsignmentID As Long) As Boolean
            EmailConsignmentPickupInTransitAlert = False

            Try
                Dim lSenderID As Long = 0

                If IsClientPref_ConsignmentPickupInTransitAlert() Then
                    ' Only SenderID is taken from the loaded consignment. The alert goes to the
                    ' sender, while the delivery alert goes to the receiver.
                    lSenderID = clsConsignment.GetConsignment(lConsignmentID, _typConnection, False, False).SenderID
                    Dim typEmailDocumentTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.Consignment_PickupInTransitAlert, lConsignmentID, _typConnection)

                    ' No matching sender address means nothing is queued and the method returns
                    ' False.
                    If clsEmail.GetReceiverEmail(LANTAVIA.Enums.ReferenceType.SenderReceiver, lSenderID, typEmailDocumentTemplate.ReceiverEmailTypeID, _typConnection).Count > 0 Then
                        EmailConsignmentPickupInTransitAlert = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ConsignPickupInTransitAlert, lConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPickupInTransitAlert, , LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPickupInTransitAlert, , , , LANTAVIA.Enums.EnumEmailAndExportType.Consignment_PickupInTransitAlert)
                    End If

                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Reads CONSIGNMENT_PICKUP_IN_TRANSIT_ALERT once per instance. Returns True only when its
        ''' default ID equals the Yes parameter ID.
        ''' </summary>
        Public Function IsClientPref_ConsignmentPickupInTransitAlert() As Boolean
            If _lClientPref_ConsignmentPickupInTransitAlert = -1 Then
                _lClientPref_ConsignmentPickupInTransitAlert = clsClientPreferences.GetClientPrefDefaultID("CONSIGNMENT_PICKUP_IN_TRANSIT_ALERT", _typConnection)
            End If
            Return _lClientPref_ConsignmentPickupInTransitAlert = clsYesNoVar.Yes(_typConnection)
        End Function


#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Document Template EmailLog"
    ''' <summary>
    ''' Document Template EmailLog
    ''' </summary>
    Public Class DocumentTemplate
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one email for one reference from a document template. The template ID goes in
        ''' NumField1 and the reference in RefID, with no RefNo and no export type.
        ''' </summary>
        Public Function EmailDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal lReferenceID As Long) As Boolean
            EmailDocumentTemplate = False

            Try
                EmailDocumentTemplate = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.DocumentTemplate, lReferenceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.DocumentTemplate, , lDocumentTemplateID)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Calls the single overload once per reference. Each reference gets its own header and
        ''' transaction, and a failure for one does not stop the rest.
        ''' </summary>
        Public Function EmailDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal lstReferenceIDs As List(Of Long)) As Boolean
            EmailDocumentTemplate = False

            Try
                For Each lReferenceID In lstReferenceIDs
                    EmailDocumentTemplate(lDocumentTemplateID, lReferenceID)
                Next

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Pickup Notification "
    ''' <summary>
    ''' Pickup Notification EmailLog
    ''' </summary>
    Public Class PickupNotification
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one pickup notification. The consignment number is RefNo, and NumField1 holds the
        ''' PickupNotification run type value.
        ''' </summary>
        Public Function EmailPickupNotification(ByVal lConsignmentID As Long, Optional ByVal sConsignmentNo As String = "") As Boolean
            EmailPickupNotification = False

            Try
                EmailPickupNotification = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PickupNotification, lConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PickupNotification, sConsignmentNo, LANTAVIA.Enums.EnumEmailLogDetailRunType.PickupNotification)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form: one header with a line per consignment, each carrying the same NumField1
        ''' value and no RefNo.
        ''' </summary>
        Public Function EmailPickupNotification(ByVal typConsignmentID As List(Of Long)) As Boolean
            EmailPickupNotification = False

            Try
                EmailPickupNotification = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PickupNotification, typConsignmentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PickupNotification, , LANTAVIA.Enums.EnumEmailLogDetailRunType.PickupNotification)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Remittance"
    ''' <summary>
    ''' Remittance EmailLog
    ''' </summary>
    Public Class Remittance
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues remittance emails for all the given IDs under a single header. Only a list form
        ''' exists, and a one-item list gives one line.
        ''' </summary>
        Public Function EmailRemittance(ByVal lstRemittanceID As List(Of Long)) As Boolean
            EmailRemittance = False

            Try
                EmailRemittance = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Remittance, lstRemittanceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.Remittance)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Customer Orders"
    ''' <summary>
    ''' Customer Orders EmailLog
    ''' </summary>
    Public Class CustomerOrder
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one customer order email. The CustomerOrders export type must have a template.
        ''' With bWithinTxn the log joins the caller's open transaction.
        ''' </summary>
        Public Function EmailCustomerOrder(ByVal lCustomerOrderID As Long, Optional ByVal sCustomerOrderNo As String = "", Optional ByVal bWithinTxn As Boolean = False) As Boolean
            EmailCustomerOrder = False

            Try
                EmailCustomerOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CustomerOrders, lCustomerOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrder, sCustomerOrderNo, , , , bWithinTxn, LANTAVIA.Enums.EnumEmailAndExportType.CustomerOrders)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form without an export type, so the header's export type is -1 and no template
        ''' check is made.
        ''' </summary>
        Public Function EmailCustomerOrder(ByVal typCustomerOrderID As List(Of Long)) As Boolean
            EmailCustomerOrder = False

            Try
                EmailCustomerOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CustomerOrders, typCustomerOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Customer Orders Cancelled"
    ''' <summary>
    ''' Customer Orders Cancelled EmailLog
    ''' </summary>
    Public Class CustomerOrderCancelled
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one cancellation email with the order number as RefNo and no export type.
        ''' </summary>
        Public Function EmailCustomerOrderCancelled(ByVal lCustomerOrderID As Long, Optional ByVal sCustomerOrderNo As String = "") As Boolean
            EmailCustomerOrderCancelled = False

            Try
                EmailCustomerOrderCancelled = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CustomerOrderCancelled, lCustomerOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderCancelled, sCustomerOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Cancellation emails for many orders under one header, with no RefNo on the lines.
        ''' </summary>
        Public Function EmailCustomerOrderCancelled(ByVal typCustomerOrderID As List(Of Long)) As Boolean
            EmailCustomerOrderCancelled = False

            Try
                EmailCustomerOrderCancelled = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CustomerOrderCancelled, typCustomerOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderCancelled)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Send CO Import Exceptions"
    ''' <summary>
    ''' Send CO Import Exceptions
    ''' </summary>
    Public Class SendCOImportExceptions
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one import-exceptions email. The scheduled task ID is RefID and its description
        ''' RefNo.
        ''' </summary>
        Public Function EmailCOImportExceptions(ByVal lScheduledTaskID As Long, Optional ByVal sTaskDescription As String = "") As Boolean
            EmailCOImportExceptions = False

            Try
                EmailCOImportExceptions = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CustomerOrderImportExceptions, lScheduledTaskID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderImportExceptions, sTaskDescription)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Support Note"
    ''' <summary>
    ''' Support Note
    ''' </summary>
    Public Class SupportNote
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues a support-note reminder. The note ID is RefID and its number RefNo. NumField1
        ''' holds the Reminder email type, NumField2 the support task ID, and the body is stored on
        ''' the line.
        ''' </summary>
        Public Function EmailSupportReminder(ByVal lSupportNoteID As Long, ByVal lSupportTaskID As Long, ByVal sSupportNoteNo As String, Optional ByVal sEmailBody As String = "") As Boolean
            EmailSupportReminder = False

            Try
                ' The email type is fixed to Reminder; this class has no other kind of
                ' support-note email.
                Dim eEmailType As LANTAVIA.Enums.EnumSupportNoteEmailType = LANTAVIA.Enums.EnumSupportNoteEmailType.Reminder

                EmailSupportReminder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.SupportNote, lSupportNoteID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.SupportNote, sSupportNoteNo, eEmailType, lSupportTaskID, sEmailBody)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function


#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Purchase Order"
    ''' <summary>
    ''' Purchase Order EmailLog
    ''' </summary>
    Public Class PurchaseOrder
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one purchase order email with the order number as RefNo. CreateEmail sends
        ''' purchase orders and forecasts through the same sender.
        ''' </summary>
        Public Function EmailPurchaseOrder(ByVal lPurchaseOrderID As Long, Optional ByVal sPurchaseOrderNo As String = "") As Boolean
            EmailPurchaseOrder = False

            Try
                EmailPurchaseOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PurchaseOrder, lPurchaseOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseOrder, sPurchaseOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form: one header, one line per purchase order, no RefNo.
        ''' </summary>
        Public Function EmailPurchaseOrder(ByVal typPurchaseOrderID As List(Of Long)) As Boolean
            EmailPurchaseOrder = False

            Try
                EmailPurchaseOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PurchaseOrder, typPurchaseOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Purchase Forecast"
    ''' <summary>
    ''' Purchase Forecast EmailLog
    ''' </summary>
    Public Class PurchaseForecast
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one purchase forecast, which is a purchase order ID under the PurchaseForecast
        ''' run types.
        ''' </summary>
        Public Function EmailPurchaseForecast(ByVal lPurchaseOrderID As Long, Optional ByVal sPurchaseOrderNo As String = "") As Boolean
            EmailPurchaseForecast = False

            Try
                EmailPurchaseForecast = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PurchaseForecast, lPurchaseOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseForecast, sPurchaseOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form of the forecast email under one header.
        ''' </summary>
        Public Function EmailPurchaseForecast(ByVal typPurchaseOrderID As List(Of Long)) As Boolean
            EmailPurchaseForecast = False

            Try
                EmailPurchaseForecast = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PurchaseForecast, typPurchaseOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseForecast)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "PurchaceCredit"
    ''' <summary>
    ''' Purchase Credit EmailLog
    ''' </summary>
    Public Class PurchaseCredit
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one purchase credit email. The charged value goes in NumField1 and defaults to
        ''' undefined. CreateEmail has no case for PurchaseCredit, so it is sent through the generic
        ''' branch.
        ''' </summary>
        Public Function EmailPurchaseCredit(ByVal lPurchaseCreditID As Long, Optional ByVal sPurchaseCreditNo As String = "", Optional ByVal iCharged As ePurchaseCreditCharged = ePurchaseCreditCharged.undefined) As Boolean
            EmailPurchaseCredit = False

            Try
                EmailPurchaseCredit = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PurchaseCredit, lPurchaseCreditID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseCredit, sPurchaseCreditNo, iCharged)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form. Every line carries the same charged value in NumField1 and no RefNo.
        ''' </summary>
        Public Function EmailPurchaseCredit(ByVal typPurchaseCreditID As List(Of Long), Optional ByVal iCharged As ePurchaseCreditCharged = ePurchaseCreditCharged.undefined) As Boolean
            EmailPurchaseCredit = False

            Try
                EmailPurchaseCredit = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PurchaseCredit, typPurchaseCreditID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PurchaseCredit, , iCharged)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Pallet Load"
    ''' <summary>
    ''' Pallet Load EmailLog
    ''' </summary>
    Public Class PalletLoad
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues pallet-load emails for all the given IDs under one header. Only a list form
        ''' exists.
        ''' </summary>
        Public Function EmailPalletLoad(ByVal lstPalletLoadID As List(Of Long)) As Boolean
            EmailPalletLoad = False

            Try
                EmailPalletLoad = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.PalletLoad, lstPalletLoadID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PalletLoad)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region 'Pallet Load

#Region "CRM Notes"
    ''' <summary>
    ''' CRM Notes EmailLog
    ''' </summary>
    Public Class CRM_Notes
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one CRM note reminder. The note ID is RefID and the transaction number RefNo.
        ''' </summary>
        Public Function EmailCRMReminder(ByVal lCRM_Notes As Long, Optional ByVal sCRM_TxnNo As String = "") As Boolean
            EmailCRMReminder = False

            Try
                EmailCRMReminder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CRM_Notes, lCRM_Notes, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CRM_Notes, sCRM_TxnNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "CreditorInvoice"
    ''' <summary>
    ''' Creditor Invoice EmailLog
    ''' </summary>
    Public Class CreditorInvoices
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one creditor invoice email with the invoice number as RefNo.
        ''' </summary>
        Public Function EmailCreditorInvoice(ByVal lCreditorInvoiceID As Long, Optional ByVal sInvoiceNo As String = "") As Boolean
            EmailCreditorInvoice = False

            Try
                EmailCreditorInvoice = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CreditorInvoice, lCreditorInvoiceID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CreditorInvoice, sInvoiceNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Creditor invoice emails for many IDs under one header.
        ''' </summary>
        Public Function EmailCreditorInvoice(ByVal typCreditorInvoice As List(Of Long)) As Boolean
            EmailCreditorInvoice = False

            Try
                EmailCreditorInvoice = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.CreditorInvoice, typCreditorInvoice, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.CreditorInvoice)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Subcontractor payments"
    ''' <summary>
    ''' Subcontractor payments EmailLog
    ''' </summary>
    Public Class SubcontractorPayments
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one subcontractor payment email with the payment number as RefNo.
        ''' </summary>
        Public Function EmailSubcontractorPayment(ByVal lPaymentID As Long, Optional ByVal sPaymentNo As String = "") As Boolean
            EmailSubcontractorPayment = False

            Try
                EmailSubcontractorPayment = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.SubcontractorPayment, lPaymentID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.SubcontractorPayment, sPaymentNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Payment emails for many IDs under one header.
        ''' </summary>
        Public Function EmailSubcontractorPayment(ByVal typPayments As List(Of Long)) As Boolean
            EmailSubcontractorPayment = False

            Try
                EmailSubcontractorPayment = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.SubcontractorPayment, typPayments, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.SubcontractorPayment)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Data Wizard Output"
    ''' <summary>
    ''' Data Wizard Output
    ''' </summary>
    Public Class DataWizard
        Implements IDisposable
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues a data wizard report email. The report ID is RefID, its name RefNo, and the
        ''' file-type parameter ID NumField1. Only the DataWizardDocument run type does anything;
        ''' any other returns False with nothing queued.
        ''' </summary>
        Public Function EmailDataWizardDocument(ByVal typReport As cls_MELNEREX_Report, ByVal eEmailLogHeaderRunType As LANTAVIA.Enums.EnumEmailLogRunType) As Boolean
            EmailDataWizardDocument = False

            Try
                Dim lFileType As Long = 0
                Dim sFileType As String = ""

                Select Case eEmailLogHeaderRunType
                    Case LANTAVIA.Enums.EnumEmailLogRunType.DataWizardDocument
                        ' The output type comes from the task schedule's
                        ' DATAWIZARDREPORT_OUTPUT_TYPE setting, trimmed, and is mapped to the
                        ' EMAIL_ATTACH_FILE_TYPE parameter with that value. GetEmailAttachment
                        ' later reads NumField1 as its file type.
                        sFileType = typReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_OUTPUT_TYPE").Trim
                        lFileType = _typConnection.prmParameters.GetParamID("EMAIL_ATTACH_FILE_TYPE", LANTAVIA.Enums.SearchParam_Types.Value, sFileType)
                        EmailDataWizardDocument = CreateEmailLog(eEmailLogHeaderRunType, typReport.ID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.DatawizardDocument, typReport.Name, lFileType)

                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Form variant of the data wizard email. It reads DATAWIZARDFORM_OUTPUT_TYPE and acts only
        ''' for the DataWizardForm run type. The form ID and name become RefID and RefNo.
        ''' </summary>
        Public Function EmailDataWizardDocument(ByVal typForm As cls_MELNEREX_Form, ByVal eEmailLogHeaderRunType As LANTAVIA.Enums.EnumEmailLogRunType) As Boolean
            EmailDataWizardDocument = False

            Try
                Dim lFileType As Long = 0
                Dim sFileType As String = ""

                Select Case eEmailLogHeaderRunType
                    Case LANTAVIA.Enums.EnumEmailLogRunType.DataWizardForm
                        sFileType = typForm._TaskSchedule.GetConfigValue("DATAWIZARDFORM_OUTPUT_TYPE").Trim
                        lFileType = _typConnection.prmParameters.GetParamID("EMAIL_ATTACH_FILE_TYPE", LANTAVIA.Enums.SearchParam_Types.Value, sFileType)
                        EmailDataWizardDocument = CreateEmailLog(eEmailLogHeaderRunType, typForm.ID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.DatawizardForm, typForm.Name, lFileType)
                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Dispose only sets the flag.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
#End Region

#Region "Pre Delivery Confirmation"
    ''' <summary>
    ''' Pre Delivery Confirmation output
    ''' </summary>
    Public Class PreDeliveryConfirmation
        Implements IDisposable
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues a pre-delivery confirmation. The record ID is RefID, its sender/receiver code
        ''' RefNo, and NumField1 is 0. Any run type other than PreDeliveryConfirmation returns
        ''' False.
        ''' </summary>
        Public Function EmailPreDeliveryConfirmation(ByVal typPreDelConfirm As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmation, ByVal eEmailLogHeaderRunType As LANTAVIA.Enums.EnumEmailLogRunType) As Boolean
            EmailPreDeliveryConfirmation = False

            Try

                Dim lFileType As Long = 0
                Select Case eEmailLogHeaderRunType
                    Case LANTAVIA.Enums.EnumEmailLogRunType.PreDeliveryConfirmation
                        EmailPreDeliveryConfirmation = CreateEmailLog(eEmailLogHeaderRunType, typPreDelConfirm.ID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.PreDeliveryConfirmation, typPreDelConfirm._SenderReceiverCode, lFileType)

                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
#End Region

#Region "Consignment Pre Delivery"
    ''' <summary>
    ''' Consignment Pre Delivery Advice output
    ''' </summary>
    Public Class ConsignPreDelivery
        Implements IDisposable
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues a consignment pre-delivery email for one record. The sender/receiver code becomes
        ''' RefNo. With bWithinTxn the log joins the caller's open transaction.
        ''' </summary>
        Public Function EmailPConsignPreDelivery(ByVal typConsignPreDeliv As LANTAVIA.Entities.cls_TMS_CNPreDelivery, Optional ByVal bWithinTxn As Boolean = False) As Boolean
            EmailPConsignPreDelivery = False

            Try
                Dim sSenderReceiverCode As String = ""
                ' GetDetail is given the record's sender/receiver ID and sSenderReceiverCode,
                ' searching the SenderReceiver table by ID. sSenderReceiverCode then becomes the
                ' line's RefNo.
                clsCommonFunctions.GetDetail(typConsignPreDeliv.SenderReceiverID, sSenderReceiverCode, "", AdvancedTextBox.eSearchField.ID, "SenderReceiver", "Code", "Name", False, "", _typConnection.chlHandler)

                EmailPConsignPreDelivery = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ConsignmentPreDelivery, typConsignPreDeliv.ID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ConsignPreDelivery, sSenderReceiverCode, , , , bWithinTxn)

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
#End Region

#Region "Sales Order Quote"
    ''' <summary>
    ''' SalesOrder Quote output
    ''' </summary>
    Public Class SalesOrder_Quote
        Implements IDisposable
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues one sales order quote email with the quote number as RefNo.
        ''' </summary>
        Public Function EmailSalesOrder_Quote(ByVal lSalesOrderQuoteID As Long, Optional ByVal sQuoteNo As String = "") As Boolean
            EmailSalesOrder_Quote = False

            Try
                EmailSalesOrder_Quote = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.SalesOrder_Quote, lSalesOrderQuoteID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.SalesOrderQuote, sQuoteNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
#End Region

#Region "Pro Forma Invoice: Sales Quote"
    ''' <summary>
    ''' ProFormaInvoice SalesQuote output
    ''' </summary>
    Public Class ProFormaInvoice_SalesQuote
        Implements IDisposable
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues one pro forma invoice for a sales quote. The quote ID is RefID.
        ''' </summary>
        Public Function EmailProFormaInvoice_SalesQuote(ByVal lSalesOrderQuoteID As Long, Optional ByVal sQuoteNo As String = "") As Boolean
            EmailProFormaInvoice_SalesQuote = False

            Try
                EmailProFormaInvoice_SalesQuote = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ProFormaInvoice_SalesQuote, lSalesOrderQuoteID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote, sQuoteNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
#End Region

#Region "Pro Forma Invoice: Sales Order"
    ''' <summary>
    ''' ProFormaInvoice SalesOrder output
    ''' </summary>
    Public Class ProFormaInvoice_SalesOrder
        Implements IDisposable
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Queues one pro forma invoice for a sales order. The order ID is RefID and its number
        ''' RefNo.
        ''' </summary>
        Public Function EmailProFormaInvoice_SalesOrder(ByVal lSalesOrderID As Long, Optional ByVal sOrderNo As String = "") As Boolean
            EmailProFormaInvoice_SalesOrder = False

            Try
                EmailProFormaInvoice_SalesOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.ProFormaInvoice_SalesOrder, lSalesOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder, sOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
#End Region

#Region "Rejected Customer Orders"
    ''' <summary>
    ''' Rejected Customer Orders
    ''' </summary>
    Public Class RejectedCustomerOrder
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Writes the header and line for a rejected customer order directly, without
        ''' CreateEmailLog. No template check is made and no SMS rows are added. The line's RefID
        ''' and NumField2 are the customer ID, NumField1 is the product ID, and the text fields hold
        ''' the order reference, the customer reference and the file name. Returns True only after
        ''' both inserts are committed.
        ''' </summary>
        Public Function EmailRejectedOrder(ByVal typOrder As LANTAVIA.Entities.cls_CustomerOrder, sFileName As String, lProductID As Long) As Boolean


            Try

                Dim typEmailLogHeader As New LANTAVIA.Entities.cls_EmailLogHeader
                Dim typEmailLogLines As New LANTAVIA.Entities.cls_EmailLogLines
                Dim bSuccess As Boolean = False
                Dim sSQL As String = ""
                ' Run type ID for RejectedCustomerOrder. Val turns a missing value into 0.
                Dim lRunTypeID As Long = Val(clsEmailLogRunTypeVar.GetValue(LANTAVIA.Enums.EnumEmailLogRunType.RejectedCustomerOrder, _typConnection, LANTAVIA.Enums.ReturnTypes.ID))

                typEmailLogHeader.RunningTypeID = lRunTypeID
                typEmailLogHeader.StatusID = Val(clsEmailLogHeaderStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogStatus.Outstanding, _typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                typEmailLogHeader.CreateByID = _typConnection.chlHandler.UserID
                typEmailLogHeader.LastUserID = _typConnection.chlHandler.UserID

                typEmailLogLines.LastUserID = _typConnection.chlHandler.UserID
                ' The customer ID is the reference here, not the order's own ID. The order
                ' reference goes in RefNo.
                typEmailLogLines.RefID = typOrder.CustomerID
                typEmailLogLines.RefNo = typOrder.Reference
                typEmailLogLines.GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Outstanding, _typConnection, LANTAVIA.Enums.ReturnTypes.ID)
                typEmailLogLines.StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Outstanding, _typConnection, LANTAVIA.Enums.ReturnTypes.ID)
                typEmailLogLines.TypeID = Val(clsEmailLogDetailRunTypeVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailRunType.CustomerOrderRejected, _typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                typEmailLogLines.NumField1 = lProductID
                typEmailLogLines.NumField2 = typOrder.CustomerID
                typEmailLogLines.TextField1 = typOrder.Reference
                typEmailLogLines.TextField2 = typOrder.CustomerReference
                typEmailLogLines.TextField3 = sFileName

                ' Header and line are written as two statements on one explicit transaction. The
                ' line needs the header's ID, which is read from the connector after the first
                ' statement instead of from an SQL variable.
                bSuccess = _typConnection.dbcConnector.BeginTransaction()

                If bSuccess Then
                    ' Only @RunningNo is declared. There is no header-ID variable, which is why
                    ' the line insert below gets an empty variable name and an explicit HeaderID.
                    sSQL &= "DECLARE @RunningNo AS Varchar(50) " & vbCrLf
                    sSQL &= " SET @RunningNo = (" & clsCommonFunctions.GenerateNumber("EMAIL_LOG_HEADER", _typConnection) & ")"
                    sSQL &= clsEmailLogHeader.GetSQL_Insert_EmailLogHeader(typEmailLogHeader, _typConnection, "@RunningNo")
                    bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)

                End If


                If bSuccess Then
                    ' Identity returns the ID created by the header insert just executed. It must
                    ' be read before any other statement runs on this connection.
                    typEmailLogHeader.ID = _typConnection.dbcConnector.Identity
                    typEmailLogLines.HeaderID = typEmailLogHeader.ID
                    ' With HeaderID set on the entity, the empty variable name lets the insert use
                    ' that number directly.
                    sSQL = clsEmailLogLines.GetSQL_Insert_EmailLogLines(typEmailLogLines, _typConnection, "")
                    bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)

                End If

                ' Commits only after both inserts succeed. A failed commit also ends in the
                ' rollback below.
                If bSuccess Then bSuccess = _typConnection.dbcConnector.CommitTransaction()

                ' Any failed step rolls back and reports the connector's stored error, and the
                ' method returns False.
                If Not bSuccess Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                EmailRejectedOrder = bSuccess

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' After an exception, control jumps to ErrorExit to return False. The normal path
                ' leaves at Exit Function, with the result set from bSuccess.
                GoTo ErrorExit
            End Try

            Exit Function

ErrorExit:
            EmailRejectedOrder = False
        End Function


#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Stock Order"
    ''' <summary>
    ''' Stock Order EmailLog
    ''' </summary>
    Public Class StockOrder
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        'mimic of the Customermerchandising customer Order email module
        Public Function EmailStockOrder(ByVal lStockOrderID As Long, Optional ByVal bWithinTxn As Boolean = False) As Boolean
            ' Queues one stock order email. The StockOrder export type must have a template. The
            ' four empty slots leave RefNo, NumField1, NumField2 and the body blank. With
            ' bWithinTxn the log joins the caller's open transaction.
            EmailStockOrder = False

            Try
                EmailStockOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.StockOrder, lStockOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrder, , , , , bWithinTxn, LANTAVIA.Enums.EnumEmailAndExportType.StockOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form: one header, one line per stock order. The export type is stored without a
        ''' template check.
        ''' </summary>
        Public Function EmailStockOrder(ByVal typStockOrderID As List(Of Long)) As Boolean
            EmailStockOrder = False

            Try
                EmailStockOrder = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.StockOrder, typStockOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrder, , , , LANTAVIA.Enums.EnumEmailAndExportType.StockOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "StockOrderQA"
    ''' <summary>
    ''' Stock Order QA EmailLog
    ''' </summary>
    Public Class StockOrderQA
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        'mimic of the Customermerchandising customer Order email module
        Public Function EmailStockOrderQA(ByVal lStockOrderID As Long, sReferenceNo As String, Optional ByVal bWithinTxn As Boolean = False) As Boolean
            ' Queues one stock order QA email with the given reference as RefNo. The StockOrderQA
            ' export type must have a template. bWithinTxn joins the caller's transaction.
            EmailStockOrderQA = False

            Try
                EmailStockOrderQA = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.StockOrderQA, lStockOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrderQA, sReferenceNo, , , , bWithinTxn, LANTAVIA.Enums.EnumEmailAndExportType.StockOrderQA)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' List form of the QA email under one header, with no RefNo.
        ''' </summary>
        Public Function EmailStockOrderQA(ByVal typStockOrderID As List(Of Long)) As Boolean
            EmailStockOrderQA = False

            Try
                EmailStockOrderQA = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.StockOrderQA, typStockOrderID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.StockOrderQA, , , , LANTAVIA.Enums.EnumEmailAndExportType.StockOrderQA)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

#Region "Notifications EmailLog"
    ''' <summary>
    ''' Notifications EmailLog
    ''' </summary>
    Public Class NotificationsEmailLog
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

        ''' <summary>
        ''' Queues one notification email for the notification's ID. It always runs inside the
        ''' caller's open transaction (bWithinTxn True), so it commits or rolls back with the
        ''' caller's work. The Notification run type means no SMS log rows are added.
        ''' </summary>
        Public Function CreateNotificationEmailLog(ByVal typNotification As LANTAVIA.Entities.cls_Notification, ByVal lstRecipients As List(Of LANTAVIA.Entities.cls_NotificationRecipient), ByVal eExportType As LANTAVIA.Enums.EnumEmailAndExportType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
            CreateNotificationEmailLog = False

            Try
                Dim sSQL As String = ""

                ' The empty sSQL string becomes RefNo, and NumField1 carries the Notification run
                ' type value. eExportType must have a template when it is above 0.
                CreateNotificationEmailLog = CreateEmailLog(LANTAVIA.Enums.EnumEmailLogRunType.Notification, typNotification.ID, _typConnection, LANTAVIA.Enums.EnumEmailLogDetailRunType.Notification, sSQL, LANTAVIA.Enums.EnumEmailLogDetailRunType.Notification, , , True, eExportType)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function


#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            ' Dispose only sets the flag; the connection is left for its owner to manage.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class
#End Region

#End Region

End Class
