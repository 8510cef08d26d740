Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Mails a consignment invoice's customer summary. The log header carries the mailing type
''' (Consignment_InvoiceCustSummary), whose template names the receivers and the form, so the
''' generic document mailer does the work.
''' </summary>
Public Class clsEmail_ConsignInvCustSummary

    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Return clsEmail_Generic.CreateEmail(typEmailLogLine, typConnection)
    End Function

End Class
