' Wraps clsEmailDocumentTemplate lookups for a mailing type and reports every error through
' chlHandler instead of throwing. GetEmailTemplate fetches the template and, only when one was
' found, adds the document's sender. ValidateEmailTemplate is the check a mailer runs on that
' result before building log lines. GetTemplate copies the same template into cls_EmailTemplate,
' including its export file settings.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The e-mail template of a document being mailed (the [EmailDocumentTemplate] rows read by
''' clsEmailDocumentTemplate), with the document's own sender filled in.
''' </summary>
Public Class clsEmailTemplate

    ''' <summary>
    ''' The active template of the mailing type for the document lDocumentID, with
    ''' _DocumentSenderEmailAddress filled from the document.
    ''' </summary>
    Public Shared Function GetEmailTemplate(ByVal eEmailAndExportType As EnumEmailAndExportType,
                                            ByVal lDocumentID As Long,
                                            ByVal typConnection As IConnectionVars,
                                            Optional ByVal bShowError As Boolean = True,
                                            Optional ByVal lUserID As Long = 0) As cls_EmailDocumentTemplate
        ' bShowError decides whether the lookup itself shows a message when nothing is found.
        ' lUserID is passed through unchanged.
        Dim typTemplate As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(eEmailAndExportType, typConnection, bShowError, lUserID)
        ' The sender lookup is skipped for ID 0, so a missing template comes back without a
        ' document sender.
        If typTemplate.ID > 0 Then clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typTemplate, lDocumentID, typConnection)
        Return typTemplate
    End Function

    ''' <summary>True for a saved, active template; else the reason is reported.</summary>
    Public Shared Function ValidateEmailTemplate(ByVal typTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Nothing and an unsaved template (ID 0 or below) are both reported as not found, with
            ' an exclamation rather than a critical message.
            If typTemplate Is Nothing OrElse typTemplate.ID <= 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The e-mail template was not found.", MsgBoxStyle.Exclamation)
                Return False
            End If
            ' Active must be exactly 1. Any other value, such as 0 or 2, is reported as inactive.
            If typTemplate.Active <> 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The e-mail template " & typTemplate.TemplateName & " is not active.", MsgBoxStyle.Exclamation)
                Return False
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, so a template that could not be checked counts as
        ' invalid.
        Return False
    End Function

    ''' <summary>The mailing type's template in the shape the print options use; Name is "" when there is none.</summary>
    Public Shared Function GetTemplate(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As cls_EmailTemplate
        ' The lookup below passes bShowError False, so a missing template raises no message and
        ' this new object is returned with its defaults.
        Dim typEmailTemplate As New cls_EmailTemplate
        Try
            Dim typTemplate As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(eEmailAndExportType, typConnection, False)
            If typTemplate.ID > 0 Then
                With typEmailTemplate
                    .Name = typTemplate.TemplateName
                    .ReceiverEmailTypeID = typTemplate.ReceiverEmailTypeID
                    .Sender = typTemplate.Sender
                    .CC = typTemplate.CCEmail
                    .BCC = typTemplate.BCCEmail
                    .ReplyTo = typTemplate.ReplyTo
                    .Subject = typTemplate.Subject
                    .Body = typTemplate._TemplateContent_HTML.ToString
                    .TemplateType = eEmailAndExportType
                    ' The template stores the flag as a number, and only 1 maps to True. The same
                    ' value is copied into ExportFileInfo so both flags agree.
                    .ShowSaveAsDialog = typTemplate.ShowSaveAsDialog = 1
                    .ExportFileInfo.Export_Type = eEmailAndExportType
                    ' A Nothing path or filename becomes "", so export code never receives
                    ' Nothing.
                    .ExportFileInfo.Path = If(typTemplate.DefaultPath, "")
                    .ExportFileInfo.Filename = If(typTemplate.Filename, "")
                    .ExportFileInfo.ShowSaveAsDialog = .ShowSaveAsDialog
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailTemplate
    End Function

End Class
