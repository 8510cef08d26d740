' Turns a queued email log line for a debtor document template into a ready-to-send log line with
' one address per debtor receiver. CreateEmail loads the template from NumField1 and RefID,
' validates it, and fetches the debtor's emails of the template's receiver type. It then lets
' GetEmailLogLines fill the line before saving it. Errors and blank addresses are reported through
' the connection's handler instead of being thrown.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports LANTAVIA.Entities
Imports System.Convert
Imports CentralHandlerLibrary

Public Class clsEmail_DocumentTemplate
    Implements System.IDisposable

    ''' <summary>
    ''' Fills the caller's log line with the template body, sender, a subject with debtor
    ''' placeholders replaced, the ready-to-send status and the template's send-as-one setting, then
    ''' adds each receiver address. Returns a list holding that line, or an empty list if there are
    ''' no receivers or an exception occurs first.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typDocument As cls_DocumentTemplate, ByVal typEmailReceivers As List(Of cls_Email), _
                                    ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_EmailLogLines)

        Dim lstEmailLogLines As New List(Of cls_EmailLogLines)

        Try

            Dim typDebtor As cls_Debtor

            '3. if no email receivers declared, exit
            If typEmailReceivers.Count < 1 Then Exit Try

            typEmailLogLine.Emailbody = typDocument._TemplateContent_HTML.ToString()
            typEmailLogLine.Sender = typDocument.Sender

            'set email template details
            With typEmailLogLine
                ' RefID is read as a debtor ID here, the same way CreateEmail uses it to fetch
                ' receivers.
                typDebtor = clsDebtor.GetDebtor(typEmailLogLine.RefID, typConnection)

                .Subject = typDocument.Subject
                ' For example, the subject "Statement <<DEBTORNO>>" for debtor number 1001 becomes
                ' "Statement 1001".
                .Subject = Replace(.Subject, "<<DEBTORNO>>", typDebtor.DebtorNo)
                .Subject = Replace(.Subject, "<<DEBTORNAME>>", typDebtor.DebtorName)

                .StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.readytosend, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.readytosend, typConnection)

                .NumField1 = typEmailLogLine.NumField1
                .SendAsOneEmail = typDocument.SendAsOneEmail

            End With

            lstEmailLogLines.Add(typEmailLogLine)

            '6. for each email receiver, add new address to logline
            For Each typEmail As cls_Email In typEmailReceivers
                ' A blank address is reported as an error carrying the RefID and the address, and
                ' the loop moves on to the next receiver.
                If typEmail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler( _
                            Reflection.MethodBase.GetCurrentMethod.Name, _
                            New Exception(typConnection.chlHandler.GetMLMessage("clsEmail_DocumentTemplate_1", New String() {typEmailLogLine.RefID, typEmail.EmailAddress})))
                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", LANTAVIA.Enums.EnumEmailLogDetailStatus.readytosend))
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstEmailLogLines

    End Function

    ''' <summary>
    ''' Returns True only when the template validates, the debtor has at least one receiver and
    ''' SaveOrUpdateEmailLogLines succeeds.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False

        Try

            Dim typDocument As New cls_DocumentTemplate
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)

            ' NumField1 is read as the template ID and RefID as the debtor ID.
            typDocument = clsDocumentTemplate.GetDocumentTemplate(ToInt64(typEmailLogLine.NumField1), typEmailLogLine.RefID, typConnection)
            If clsDocumentTemplate.ValidateDocumentTemplate(typDocument, typConnection) = False Then Exit Try

            'get email receivers
            Dim lstEmailReceivers As List(Of cls_Email)
            lstEmailReceivers = clsEmail.GetEmails(LANTAVIA.Enums.ReferenceType.Debtor, typEmailLogLine.RefID, typConnection, typDocument.ReceiverEmailTypeID)
            '2. return error if no receiver
            If lstEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", New String() {typEmailLogLine.RefID})))
                Exit Try
            End If

            'get email log lines
            lstEmailLogLines = clsEmail_DocumentTemplate.GetEmailLogLines(typDocument, lstEmailReceivers, typEmailLogLine, typConnection)

            'save
            blnSuccess = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)

            typDocument = Nothing
            lstEmailReceivers.Clear()
            lstEmailReceivers = Nothing
            lstEmailLogLines.Clear()
            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return blnSuccess

    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Both branches are empty, so Dispose only records disposedValue.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
