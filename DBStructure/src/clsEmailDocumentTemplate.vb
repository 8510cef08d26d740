' Reads e-mail templates for document types from [EmailDocumentTemplate] and works out, for one
' document, who sends it and where it goes. A template is chosen by mailing type through its
' EXPORT_MAILING_TYPE parameter (GetTemplateForID), and a user's own active template wins over the
' shared one. Each template is mapped column by column with the tolerant Read helpers, so rows
' that lack columns still load. The document side runs the SQL stored in that parameter's
' TextField2, 3 or 4, passing the document ID, through GetDocumentData.
' GetDocumentSendersEmailAddress joins both sides: it turns the template's sender reference type
' and the document's sender ID into an address using clsEmail's lookup by type, then by default.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' E-mail templates per document type ([EmailDocumentTemplate]; TemplateForID is the
''' EXPORT_MAILING_TYPE parameter whose NumField1 holds the EnumEmailAndExportType). Sender and
''' receiver reference types are REFERENCE_TYPE parameters (NumField1 = ReferenceType).
''' The mailing type's parameter tells how a document leads to its people: TextField2 is a query
''' giving the sender's reference ID, TextField3 one giving the receiver's reference ID, and
''' TextField4 one giving the receivers' addresses (column EmailAddress); each takes the document
''' ID as @DocumentID.
''' </summary>
Public Class clsEmailDocumentTemplate

    ''' <summary>
    ''' Returns every template column plus the code, description and NumField1 of the sender and
    ''' receiver parameters. The two aliased LEFT JOINs keep templates that lack either parameter;
    ''' their extra columns come back null and are read as 0 or empty.
    ''' </summary>
    Public Shared Function GetSQL_EmailDocumentTemplate(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        sSQL = " SELECT [EmailDocumentTemplate].* "
        sSQL &= ", [P_Sender].[NumField1] AS [SenderReferenceTypeNum], [P_Sender].[Code] AS [SenderReferenceTypeCode], [P_Sender].[Description] AS [SenderReferenceTypeDescription] "
        sSQL &= ", [P_Receiver].[NumField1] AS [ReceiverReferenceTypeNum], [P_Receiver].[Code] AS [ReceiverReferenceTypeCode], [P_Receiver].[Description] AS [ReceiverReferenceTypeDescription] "
        sSQL &= " FROM [EmailDocumentTemplate] "
        sSQL &= " LEFT JOIN [Param] AS [P_Sender] ON [P_Sender].[ID] = [EmailDocumentTemplate].[SenderReferenceTypeID] "
        sSQL &= " LEFT JOIN [Param] AS [P_Receiver] ON [P_Receiver].[ID] = [EmailDocumentTemplate].[ReceiverReferenceTypeID] "
        ' sCondition is appended as it stands, so it must be empty or start with WHERE.
        ' GetEmailTemplate adds its ORDER BY after it.
        If sCondition <> "" Then sSQL &= " " & sCondition
        Return sSQL
    End Function

    ''' <summary>
    ''' Nothing or DBNull gives an empty string. A byte array is decoded as UTF-8, so content stored
    ''' as binary reads the same as text columns.
    ''' </summary>
    Private Shared Function ReadText(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        If TypeOf oValue Is Byte() Then Return System.Text.Encoding.UTF8.GetString(DirectCast(oValue, Byte()))
        Return oValue.ToString
    End Function

    ''' <summary>
    ''' A missing column or DBNull gives 0. Val reads the leading number of the value's text: "42"
    ''' gives 42, and text with no leading number gives 0 instead of throwing. CLng then rounds any
    ''' fraction, so 2.5 gives 2.
    ''' </summary>
    Private Shared Function ReadLong(ByVal drwRow As DataRow, ByVal sColumn As String) As Long
        If Not drwRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(drwRow(sColumn)) Then Return 0
        Return CLng(Val(drwRow(sColumn).ToString))
    End Function

    ''' <summary>
    ''' A missing column gives an empty string; ReadText handles DBNull.
    ''' </summary>
    Private Shared Function ReadString(ByVal drwRow As DataRow, ByVal sColumn As String) As String
        If Not drwRow.Table.Columns.Contains(sColumn) Then Return ""
        Return ReadText(drwRow(sColumn))
    End Function

    ''' <summary>
    ''' Every field goes through the Read helpers. A row from any query, even one with fewer columns
    ''' or with nulls, fills what it has and leaves 0 or empty for the rest. The two dates are set
    ''' only when present and not null. On an exception the error is reported as critical and the
    ''' partly filled template is returned.
    ''' </summary>
    Public Shared Function Populate_EmailDocumentTemplate(ByVal drwRow As DataRow, ByVal typConnection As IConnectionVars) As cls_EmailDocumentTemplate
        Dim typTemplate As New cls_EmailDocumentTemplate
        Try
            With typTemplate
                .ID = ReadLong(drwRow, "ID")
                .TemplateForID = ReadLong(drwRow, "TemplateForID")
                .TemplateName = ReadString(drwRow, "TemplateName")
                .ReceiverEmailTypeID = ReadLong(drwRow, "ReceiverEmailTypeID")
                If drwRow.Table.Columns.Contains("LastUpdated") AndAlso Not IsDBNull(drwRow("LastUpdated")) Then .LastUpdated = CDate(drwRow("LastUpdated"))
                .LastUserID = ReadLong(drwRow, "LastUserID")
                .CreateByID = ReadLong(drwRow, "CreateByID")
                If drwRow.Table.Columns.Contains("CreateDate") AndAlso Not IsDBNull(drwRow("CreateDate")) Then .CreateDate = CDate(drwRow("CreateDate"))
                .Sender = ReadString(drwRow, "Sender")
                ' The CC and BCC columns are stored in CCEmail and BCCEmail.
                .CCEmail = ReadString(drwRow, "CC")
                .BCCEmail = ReadString(drwRow, "BCC")
                .ReplyTo = ReadString(drwRow, "ReplyTo")
                .Subject = ReadString(drwRow, "Subject")
                .Note = ReadString(drwRow, "Note")
                .Active = CInt(ReadLong(drwRow, "Active"))
                .Filename = ReadString(drwRow, "Filename")
                .SenderEmailTypeID = ReadLong(drwRow, "SenderEmailTypeID")
                .DefaultPath = ReadString(drwRow, "DefaultPath")
                .ShowSaveAsDialog = CInt(ReadLong(drwRow, "ShowSaveAsDialog"))
                .TemplateUserID = ReadLong(drwRow, "TemplateUserID")
                .UseSender = CInt(ReadLong(drwRow, "UseSender"))
                .UseSenderCC = CInt(ReadLong(drwRow, "UseSenderCC"))
                .UseSenderBCC = CInt(ReadLong(drwRow, "UseSenderBCC"))
                .SendAsOneEmail = CType(CInt(ReadLong(drwRow, "SendAsOneEmail")), YesNoType)
                ' The three content versions are wrapped in StringBuilders, which are empty when
                ' the column is missing or null.
                ._TemplateContent_RTF = New System.Text.StringBuilder(ReadString(drwRow, "TemplateContent_RTF"))
                ._TemplateContent_HTML = New System.Text.StringBuilder(ReadString(drwRow, "TemplateContent_HTML"))
                ._TemplateContent_TXT = New System.Text.StringBuilder(ReadString(drwRow, "TemplateContent_TXT"))
                ._SenderReferenceTypeID = ReadLong(drwRow, "SenderReferenceTypeID")
                ' The Num values come from NumField1 of the joined parameters.
                ' GetDocumentSendersEmailAddress casts the sender value to ReferenceType. Each
                ' value is 0 when the template has no such parameter.
                ._SenderReferenceTypeeNum = CInt(ReadLong(drwRow, "SenderReferenceTypeNum"))
                ._SenderReferenceTypeCode = ReadString(drwRow, "SenderReferenceTypeCode")
                ._SenderReferenceTypeDescription = ReadString(drwRow, "SenderReferenceTypeDescription")
                ._ReceiverReferenceTypeID = ReadLong(drwRow, "ReceiverReferenceTypeID")
                ._ReceiverReferenceTypeeNum = CInt(ReadLong(drwRow, "ReceiverReferenceTypeNum"))
                ._ReceiverReferenceTypeCode = ReadString(drwRow, "ReceiverReferenceTypeCode")
                ._ReceiverReferenceTypeDescription = ReadString(drwRow, "ReceiverReferenceTypeDescription")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTemplate
    End Function

    ''' <summary>The first template sCondition finds (a user's own before the shared one), or an empty one.</summary>
    Public Shared Function GetEmailTemplate(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_EmailDocumentTemplate
        ' Templates are ordered by TemplateUserID descending, then by ID, and only the first row
        ' is used. With candidates for users 0 and 12, the user-12 template wins; among equal user
        ' IDs the lowest ID wins.
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_EmailDocumentTemplate(typConnection, sCondition) & " ORDER BY [EmailDocumentTemplate].[TemplateUserID] DESC, [EmailDocumentTemplate].[ID] ", "Table", htParameters)
        ' An error is reported as critical. An error and an empty result both end in a new
        ' template whose ID is 0, which callers test.
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Case TrueFalseErrorType._Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Case TrueFalseErrorType._False
                Return Populate_EmailDocumentTemplate(dtsData.Tables(0).Rows(0), typConnection)
        End Select
        Return New cls_EmailDocumentTemplate
    End Function

    Public Shared Function GetEmailTemplate(ByVal lEmailTemplateID As Long, ByVal typConnection As IConnectionVars) As cls_EmailDocumentTemplate
        ' The ID is bound as a parameter; an unknown ID gives the empty template.
        Return GetEmailTemplate(" WHERE [EmailDocumentTemplate].[ID] = @ID", typConnection, New Hashtable From {{"@ID", lEmailTemplateID}})
    End Function

    ''' <summary>
    ''' The active template of the mailing type: the user's own (lUserID, else the logged-in user)
    ''' before the one for everybody (TemplateUserID 0). With bShowError a missing template is reported.
    ''' </summary>
    Public Shared Function GetEmailTemplate(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars, ByVal bShowError As Boolean, Optional ByVal lUserID As Long = 0) As cls_EmailDocumentTemplate
        Dim typTemplate As New cls_EmailDocumentTemplate
        Try
            ' The mailing type is turned into the ID of its EXPORT_MAILING_TYPE parameter, which
            ' is the value [TemplateForID] stores.
            Dim lTemplateForID As Long = GetTemplateForID(eEmailAndExportType, typConnection)
            ' A value of 0 means the logged-in user. The IN (0, @UserID) filter then limits
            ' candidates to that user's template and the shared one, and the ordering puts the
            ' user's first. For example, user 12 with active templates ID 4 (user 0) and ID 9
            ' (user 12) gets ID 9, while a user with no own template gets ID 4.
            If lUserID = 0 Then lUserID = typConnection.chlHandler.UserID
            typTemplate = GetEmailTemplate(" WHERE [EmailDocumentTemplate].[TemplateForID] = @TemplateForID" &
                                           " AND [EmailDocumentTemplate].[Active] = 1 AND [EmailDocumentTemplate].[TemplateUserID] IN (0, @UserID)", typConnection, New Hashtable From {{"@TemplateForID", lTemplateForID}, {"@UserID", lUserID}})
            ' Without bShowError a missing template is silent and shows only as ID 0.
            If typTemplate.ID = 0 AndAlso bShowError Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "No active e-mail template for " & eEmailAndExportType.ToString & ".", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTemplate
    End Function

    ''' <summary>The EXPORT_MAILING_TYPE parameter of the mailing type.</summary>
    Public Shared Function GetTemplateForID(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As Long
        Return clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", CInt(eEmailAndExportType), ReturnTypes.NumField1, False)
    End Function

    Public Shared Function IsExist_EmailTemplate(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As Boolean
        ' Uses the logged-in user, so a template owned only by another user does not count.
        Return GetEmailTemplate(eEmailAndExportType, typConnection, False).ID > 0
    End Function

    ''' <summary>The template of a debtor document (invoice, statement, order ...); the sender comes from the document when its mailing type says how.</summary>
    Public Shared Function GetEmailTemplate_Debtor(ByVal lDocumentID As Long, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars, Optional ByVal lUserID As Long = 0) As cls_EmailDocumentTemplate
        Dim typTemplate As cls_EmailDocumentTemplate = GetEmailTemplate(eEmailAndExportType, typConnection, False, lUserID)
        ' The sender address is filled only for a found template. GetDocumentSendersEmailAddress
        ' reports its own errors, and its result is not checked here.
        If typTemplate.ID > 0 Then GetDocumentSendersEmailAddress(typTemplate, lDocumentID, typConnection)
        Return typTemplate
    End Function

    Public Shared Function GetEmailTemplate_Debtor_CreditNotes(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As cls_EmailDocumentTemplate
        ' The invoice ID is used as the document ID for the mailing type's queries.
        Return GetEmailTemplate_Debtor(lInvoiceID, EnumEmailAndExportType.CreditNotes_Debtor, typConnection, 0)
    End Function

    Public Shared Function GetEmailTemplate_Debtor_Statement(ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars) As cls_EmailDocumentTemplate
        ' The debtor ID is passed as the document ID, so the statement's queries receive it as
        ' @DocumentID.
        Return GetEmailTemplate_Debtor(lDebtorID, EnumEmailAndExportType.FMS_DebtorStatement, typConnection, 0)
    End Function

    ''' <summary>Runs the mailing type's query (TextField2/3/4) for the document; Nothing when it has none.</summary>
    Private Shared Function GetDocumentData(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal lDocumentID As Long, ByVal iTextField As Integer, ByVal typConnection As IConnectionVars) As DataTable
        ' The parameter is looked up from the mailing type on each call. iTextField chooses which
        ' text field holds the SQL, and any value other than 2, 3 or 4 leaves the SQL empty.
        Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "EXPORT_MAILING_TYPE", GetTemplateForID(eEmailAndExportType, typConnection), False)
        Dim sSQL As String = ""
        Select Case iTextField
            Case 2 : sSQL = typParam.TextField2
            Case 3 : sSQL = typParam.TextField3
            Case 4 : sSQL = typParam.TextField4
        End Select
        ' Nothing means no query is configured. A query that finds nothing does not give Nothing;
        ' it gives a table with no rows, so callers check for both.
        If String.IsNullOrWhiteSpace(sSQL) Then Return Nothing
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@DocumentID", lDocumentID}})
        ' A failed query is reported here and likewise returns Nothing.
        If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType._Error Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return Nothing
        End If
        Return dtsData.Tables(0)
    End Function

    ''' <summary>The ID of the record (of the template's receiver reference type) the document goes to; the document's own ID when its type names no query.</summary>
    Public Shared Function GetDocumentReceiverReferenceID(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal lDocumentID As Long, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim dtbData As DataTable = GetDocumentData(eEmailAndExportType, lDocumentID, 3, typConnection)
            ' When GetDocumentData gives Nothing, the document is its own receiver, so document 55
            ' gives 55. A query that finds no row or a null gives 0. Otherwise the result is the
            ' first cell of the first row, for example 1234.
            If dtbData Is Nothing Then Return lDocumentID
            If dtbData.Rows.Count = 0 OrElse IsDBNull(dtbData.Rows(0)(0)) Then Return 0
            Return CLng(dtbData.Rows(0)(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>The addresses the document itself names (the mailing type's TextField4 query).</summary>
    Public Shared Function GetDocumentReceivers(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal lDocumentID As Long, ByVal lReceiverEmailTypeID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_Email)
        Dim lstEmail As New List(Of cls_Email)
        Try
            Dim dtbData As DataTable = GetDocumentData(eEmailAndExportType, lDocumentID, 4, typConnection)
            If dtbData Is Nothing Then Return lstEmail
            For Each drwRow As DataRow In dtbData.Rows
                ' The address comes from the EmailAddress column when present, otherwise from the
                ' first column, and is trimmed; blank values are skipped. Each entry is a new
                ' cls_Email that carries only the address and lReceiverEmailTypeID.
                Dim sAddress As String = ReadString(drwRow, If(dtbData.Columns.Contains("EmailAddress"), "EmailAddress", dtbData.Columns(0).ColumnName)).Trim
                If sAddress <> "" Then lstEmail.Add(New cls_Email With {.EmailAddress = sAddress, .EmailTypeID = lReceiverEmailTypeID})
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstEmail
    End Function

    ''' <summary>
    ''' Fills _typEmailTemplate._DocumentSenderEmailAddress with the address (of the template's
    ''' sender e-mail type, else the default one) of the record that sends the document. False only
    ''' on an error; a document without a sender leaves the address empty.
    ''' </summary>
    Public Shared Function GetDocumentSendersEmailAddress(ByVal _typEmailTemplate As cls_EmailDocumentTemplate, ByVal _lngDocumentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Cleared first, so an address from an earlier document never survives an early
            ' return.
            _typEmailTemplate._DocumentSenderEmailAddress = ""
            ' A template without a sender reference type (NumField1 of 0 or missing) has no sender
            ' to look up, and this still counts as success.
            If _typEmailTemplate._SenderReferenceTypeeNum <= 0 Then Return True
            ' The mailing type is recovered from TemplateForID through the parameter's NumField1,
            ' the reverse of GetTemplateForID, so that the matching TextField2 query runs.
            Dim eType As EnumEmailAndExportType = CType(clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", _typEmailTemplate.TemplateForID, ReturnTypes.NumField1, False), EnumEmailAndExportType)
            Dim dtbData As DataTable = GetDocumentData(eType, _lngDocumentID, 2, typConnection)
            ' No query, no row or a null sender ID leaves the address empty and still counts as
            ' success.
            If dtbData Is Nothing OrElse dtbData.Rows.Count = 0 OrElse IsDBNull(dtbData.Rows(0)(0)) Then Return True
            Dim lSenderID As Long = CLng(dtbData.Rows(0)(0))
            Dim eReferenceType As ReferenceType = CType(_typEmailTemplate._SenderReferenceTypeeNum, ReferenceType)
            ' With SenderEmailTypeID 0, clsEmail applies no type filter and returns the first
            ' address of any type, default first. When the type has no address, the lookup falls
            ' back to the default address. If there is none either, the address stays empty.
            Dim typEmail As cls_Email = clsEmail.GetEmail(eReferenceType, lSenderID, _typEmailTemplate.SenderEmailTypeID, typConnection)
            If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(eReferenceType, lSenderID, typConnection)
            ' _SQLGetDocumentSenderID receives the sender ID as text and is set only on this path.
            _typEmailTemplate._SQLGetDocumentSenderID = lSenderID.ToString
            _typEmailTemplate._DocumentSenderEmailAddress = typEmail.EmailAddress
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, which has been reported as critical.
        Return False
    End Function

End Class
