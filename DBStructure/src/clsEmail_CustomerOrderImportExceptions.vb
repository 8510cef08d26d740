Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Mails the exceptions of a customer order import task. The log header carries the mailing
''' type, whose template names the receivers and the report, so the generic document mailer
''' does the work.
''' </summary>
Public Class clsEmail_CustomerOrderImportExceptions
    Implements IDisposable

    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Return clsEmail_Generic.CreateEmail(typEmailLogLine, typConnection)
    End Function

    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of System.Net.Mail.Attachment)
        Using objEmail_Generic As New clsEmail_Generic
            Return objEmail_Generic.GetMailAttachments(typEmailLogLines, typConnection)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
