' Queues the email telling a customer that an order was cancelled. CreateEmail loads the order
' named by the log line's RefID and fetches and validates the CustomerOrderCancelled template. It
' gets the customer's receiver addresses through clsEmail_Common.GetDebtor_ReceiverEmail and
' passes them to GetEmailLogLines before saving through
' clsEmailLogLines.SaveOrUpdateEmailLogLines. No attachment filename is set on the line.
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsResErrorHandler
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsEmail_CustomerOrderCancelled
    Implements IDisposable

#Region "Public Functions"

    ''' <summary>
    ''' The result is set through the function name. It starts False and becomes True only when the
    ''' save succeeds, so every jump to Function_CleanUp and every caught exception returns False.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        CreateEmail = False

        Try

            Dim typEmailLogLineList As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            'Get data from typEmailLogLine
            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typEmailLogLine.RefID, typConnection, False)
            'This template change the subject when the customer order is declined from customer.

            If typCustomerOrder.ID < 1 Then
                ' An order ID below 1 means RefID matched no order, so EmailTemplate_37 is logged
                ' with the RefID.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_37", {typEmailLogLine.RefID})), vbCritical)
                GoTo Function_CleanUp
            End If

            ' Retrieve Email template
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CustomerOrderCancelled, typCustomerOrder.ID, typConnection, False, 0)

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                GoTo Function_CleanUp
            End If

            ' Get the receiver
            Dim typReceiverList As List(Of cls_Email) = clsEmail_Common.GetDebtor_ReceiverEmail(typCustomerOrder.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
            ' An empty receiver list ends the method with False and, unlike a missing order, logs
            ' nothing.
            If typReceiverList.Count < 1 Then GoTo Function_CleanUp

            'Get the list of EmailLogLines
            typEmailLogLineList = GetEmailLogLines(typCustomerOrder, typReceiverList, typEmailTemplate, typEmailLogLine, typConnection)

            'save the list of EmailLogLine for processing
            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLineList, typConnection)

Function_CleanUp:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Fills the given log line from the template, using the order's CustomerReference as RefNo and
    ''' for every &lt;&lt;CUSTOMERREFERENCE&gt;&gt; in the subject, matched case-insensitively. It
    ''' then adds the line to the returned list and attaches one recipient per non-blank address.
    ''' Blank addresses are skipped without logging, and an empty receiver list returns an empty
    ''' list.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typCustomerOrder As cls_CustomerOrder, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLineList As New List(Of cls_EmailLogLines)

        Try

            If typEmailReceivers.Count < 1 Then GoTo GetEmailLogLinesException

            Dim typReceiver As cls_Email

            'Put value in EmailLogLine
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typCustomerOrder.CustomerReference
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                .Subject = Replace(.Subject, "<<CUSTOMERREFERENCE>>", typCustomerOrder.CustomerReference, 1, -1, vbTextCompare)

                ' Line status and group status both start as New_.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.id)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.id)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            'Add this emailLogLine to the List
            typEmailLogLineList.Add(typEmailLogLine)

            'Add the Email Receivers
            For Each typReceiver In typEmailReceivers
                If typReceiver.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.New_, ReturnTypes.NumField1, False))
                End If
            Next

Continue_Function:
' Shared exit for the empty-receiver jump and the normal path.
GetEmailLogLinesException:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typEmailLogLineList
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Only records that Dispose ran; the class holds nothing to release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
