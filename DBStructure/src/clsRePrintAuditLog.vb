Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The log of documents printed again ([RePrintAuditLog], columns as cls_RePrintAuditLog names
''' them): who printed which document of a report item, the how-many-th print it was, and for a
''' reprint the reason and the user who authorised it.
''' </summary>
Public Class clsRePrintAuditLog

    ''' <summary>
    ''' The prompt that asks for a reprint's authorisation (the client's "mnuRePrintPrompt"
    ''' screen): it shows the log entry and answers with the authorising user.
    ''' </summary>
    Public Interface IRePrintAuthority
        Property RePrintAuditLog As cls_RePrintAuditLog
        ReadOnly Property AuthorisedUserID As Long
    End Interface

    ''' <summary>The document's latest log entry; a new one for the document (print count 0) when it has none.</summary>
    Public Shared Function GetRePrintAuditLog(ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal lReferenceID As Long, ByVal typConnection As IConnectionVars) As cls_RePrintAuditLog
        Dim typAuditLog As New cls_RePrintAuditLog With {.ReportItem = CInt(eReportItem), .ReferenceID = lReferenceID}
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [RePrintAuditLog] WHERE [ReportItem] = @ReportItem AND [ReferenceID] = @ReferenceID ORDER BY [PrintCount] DESC, [ID] DESC", "Table", New Hashtable From {{"@ReportItem", CInt(eReportItem)}, {"@ReferenceID", lReferenceID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    clsMELNEREX_Builder.PopulateFields(typAuditLog, dtsData.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAuditLog
    End Function

    ''' <summary>
    ''' One log row per document of dicDocuments (document ID -> times printed before), printed now
    ''' by lUserID. With bWithinTxn the rows go into the caller's open transaction.
    ''' </summary>
    Public Shared Function InsertRePrintEntries(ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal lUserID As Long, ByVal lReasonID As Long, ByVal sManualReason As String,
                                                ByVal dicDocuments As Dictionary(Of Long, Integer), ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        Try
            Dim sSQL As String = "INSERT INTO [RePrintAuditLog] ([ReportItem], [ReferenceID], [ReprintReasonID], [ManualReason], [UserID], [AuthorisationUserID], [PrintWhen], [PrintCount]) " &
                                 "VALUES (@ReportItem, @ReferenceID, @ReprintReasonID, @ManualReason, @UserID, @AuthorisationUserID, GETDATE(), @PrintCount)"
            For Each kvpDocument As KeyValuePair(Of Long, Integer) In dicDocuments
                Dim htParameters As New Hashtable From {
                    {"@ReportItem", CInt(eReportItem)},
                    {"@ReferenceID", kvpDocument.Key},
                    {"@ReprintReasonID", lReasonID},
                    {"@ManualReason", If(sManualReason, "")},
                    {"@UserID", lUserID},
                    {"@AuthorisationUserID", If(lReasonID > 0, lUserID, 0L)},
                    {"@PrintCount", kvpDocument.Value + 1}}
                Dim bOK As Boolean
                If bWithinTxn Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
                Else
                    bOK = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
                End If
                If Not bOK Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
