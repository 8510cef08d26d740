Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Document templates ([DocumentTemplate]): letters mailed to a debtor from the CRM, with their
''' subject, sender and HTML content (TemplateContent_HTML).
''' </summary>
Public Class clsDocumentTemplate

    ''' <summary>
    ''' The template; a new one (ID 0) when none is found. lReferenceID is the record the letter
    ''' goes to: the mailer merges its fields, the template itself is the same for every record.
    ''' </summary>
    Public Shared Function GetDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal lReferenceID As Long, ByVal typConnection As IConnectionVars) As cls_DocumentTemplate
        Dim typDocument As New cls_DocumentTemplate
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [DocumentTemplate] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lDocumentTemplateID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    Dim drwRow As DataRow = dtsData.Tables(0).Rows(0)
                    clsCommonFunctions.PopulateStructureObject(typDocument, drwRow, typConnection)
                    If drwRow.Table.Columns.Contains("Active") AndAlso Not IsDBNull(drwRow("Active")) Then typDocument.Active = CType(CInt(drwRow("Active")), YesNoType)
                    If drwRow.Table.Columns.Contains("SendAsOneEmail") AndAlso Not IsDBNull(drwRow("SendAsOneEmail")) Then typDocument.SendAsOneEmail = CType(CInt(drwRow("SendAsOneEmail")), YesNoType)
                    If drwRow.Table.Columns.Contains("TemplateContent_HTML") AndAlso Not IsDBNull(drwRow("TemplateContent_HTML")) Then
                        Dim oContent As Object = drwRow("TemplateContent_HTML")
                        typDocument._TemplateContent_HTML = New System.Text.StringBuilder(If(TypeOf oContent Is Byte(), System.Text.Encoding.UTF8.GetString(DirectCast(oContent, Byte())), oContent.ToString))
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDocument
    End Function

    ''' <summary>True for a saved, active template with a subject; else the reason is reported.</summary>
    Public Shared Function ValidateDocumentTemplate(ByVal typDocument As cls_DocumentTemplate, ByVal typConnection As IConnectionVars) As Boolean
        If typDocument Is Nothing OrElse typDocument.ID <= 0 Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The document template was not found.", MsgBoxStyle.Exclamation)
            Return False
        End If
        If typDocument.Active <> YesNoType.Yes Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The document template " & typDocument.Template_Code & " is not active.", MsgBoxStyle.Exclamation)
            Return False
        End If
        If typDocument.Subject.Trim = "" Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The document template " & typDocument.Template_Code & " has no subject.", MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

End Class
