' Builds a MailMessage from the call's arguments and the From property, then sends it through one
' SmtpClient that is created on the first send and kept for later ones. Host, port, SSL and
' credentials are copied from the properties on every send, so they may change between calls.
' Dispose releases that client, and a later SendMail creates a fresh one.
Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Sends e-mail through an SMTP server. SendMail reports failure by returning False and keeps the
''' exception in ErrorException for the caller.
''' </summary>
Public Class clsMail
    Implements IDisposable

    Public Property SMTPServer As String = ""
    Public Property Port As Integer = 25
    Public Property EnableSSL As Boolean
    Public Property Credentials As NetworkCredential
    Public Property From As String = ""
    Public Property ErrorException As Exception

    Private _smtClient As SmtpClient

    Public Sub New()
    End Sub

    Public Sub New(ByVal sSMTPServer As String)
        SMTPServer = sSMTPServer
    End Sub

    ''' <summary>
    ''' sTo, sCCTo and sBCCTo hold addresses separated by ";" or ",". An empty sFrom uses From.
    ''' </summary>
    Public Function SendMail(ByVal sSubject As String, ByVal sBody As String, ByVal sFrom As String,
                             ByVal sTo As String, Optional ByVal sCCTo As String = "",
                             Optional ByVal sBCCTo As String = "", Optional ByVal bIsHTMLMail As Boolean = True,
                             Optional ByVal lstMailAttachment As List(Of Attachment) = Nothing) As Boolean
        Try
            ' Cleared first so that an exception from an earlier call is not reported after this
            ' one succeeds.
            ErrorException = Nothing
            ' Disposing the message also disposes the attachments added from lstMailAttachment, so
            ' the caller cannot reuse them after the call.
            Using mmsMessage As New MailMessage()
                mmsMessage.From = New MailAddress(If(String.IsNullOrWhiteSpace(sFrom), From, sFrom).Trim)
                AddAddresses(mmsMessage.To, sTo)
                AddAddresses(mmsMessage.CC, sCCTo)
                AddAddresses(mmsMessage.Bcc, sBCCTo)
                mmsMessage.Subject = sSubject
                mmsMessage.Body = sBody
                mmsMessage.IsBodyHtml = bIsHTMLMail
                If lstMailAttachment IsNot Nothing Then
                    For Each attFile As Attachment In lstMailAttachment
                        mmsMessage.Attachments.Add(attFile)
                    Next
                End If

                If _smtClient Is Nothing Then _smtClient = New SmtpClient()
                _smtClient.Host = SMTPServer
                _smtClient.Port = Port
                _smtClient.EnableSsl = EnableSSL
                ' When Credentials is Nothing, the reused client keeps any credentials an earlier
                ' send gave it.
                If Credentials IsNot Nothing Then _smtClient.Credentials = Credentials
                _smtClient.Send(mmsMessage)
            End Using
            Return True
        Catch ex As Exception
            ErrorException = ex
            Return False
        End Try
    End Function

    Private Shared Sub AddAddresses(ByVal macList As MailAddressCollection, ByVal sAddresses As String)
        If String.IsNullOrEmpty(sAddresses) Then Exit Sub
        For Each sAddress As String In sAddresses.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If sAddress.Trim <> "" Then macList.Add(sAddress.Trim)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _smtClient IsNot Nothing Then _smtClient.Dispose()
        ' Reset so that a later SendMail builds a new client instead of using the disposed one.
        _smtClient = Nothing
    End Sub

End Class
