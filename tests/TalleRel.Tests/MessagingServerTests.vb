' Tests e-mail and SMS sending end to end, from rows written directly into the client's database
' through to what reaches a receiver on this machine. Each test first inserts the set-up rows
' normally saved by screens, through Insert and ParamID on the client's SQL Server connector. It
' then resets cached lists so those rows are seen, creates the logs or events through the
' DBStructure classes, and starts the server's mail server or TalleRel tasks. Received SMTP
' transcripts and provider messages are checked, and the status rows are compared with the Param
' IDs for the expected enum values.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports LANTAVIA.Enums
Imports TalleRel
Imports Xunit

''' <summary>
''' Messaging from the client's start to the server's tasks: e-mails from a document
''' template logged by the client and sent by the server's e-mail processor through an SMTP
''' receiver on this machine; SMS logged for a manifest's lines and sent by the server's SMS task
''' to the SMS provider stand-in (stubs/SmsProvider).
''' </summary>
Public Class MessagingServerTests
    ''' <summary>
    ''' Loopback port the SMTP listener binds; a test only passes if the mail server delivers to
    ''' this port.
    ''' </summary>
    Private Const cSmtpPort As Integer = 5183
    Private Const cSmsPort As Integer = 5190

    ''' <summary>The server's settings, then the client's start on them, logged in.</summary>
    Public Sub New()
        ' Runs before every test, because xUnit builds a new instance for each one.
        ServerTests.StartClient(True)
    End Sub

    ''' <summary>
    ''' Cast to SQLServer for Identity and the parameterised calls; the cast throws if the client
    ''' holds another connector type.
    ''' </summary>
    Private Shared ReadOnly Property Connector As DBConnector.SQLServer
        Get
            Return CType(Client.Mod_Start.gtypConnection.dbcConnector, DBConnector.SQLServer)
        End Get
    End Property

    ''' <summary>
    ''' Fails the test if the statement fails, then returns the identity of the row just inserted.
    ''' An empty Hashtable is passed when no parameters are given.
    ''' </summary>
    Private Shared Function Insert(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Long
        Assert.True(Connector.ExecSQL(sSQL, If(htParameters, New Hashtable)))
        Return Connector.Identity
    End Function

    Private Shared Function ParamID(ByVal sParam As String, ByVal iValue As Integer) As Long
        ' Status and type columns hold Param row IDs, not enum values, so the ID is looked up by
        ' Param name and NumField1. Rows(0) throws if no row matches.
        Return CLng(Connector.GetDataSet("SELECT [ID] FROM [Param] WHERE [Param] = @Param AND [NumField1] = @Value", "Table",
                                         New Hashtable From {{"@Param", sParam}, {"@Value", iValue}}).Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub TwoEmailsFromATemplateAreSentByTheMailServerAndTheirHeaderCompleted()
        ' The set-up screens' rows: a letter and two debtors with an address each.
        Dim lTemplateID As Long = Insert("INSERT INTO [DocumentTemplate] ([Template_Code], [Active], [Subject], [Sender], [TemplateContent_HTML]) VALUES ('REMINDER', 1, 'Reminder for <<DEBTORNAME>>', 'office@example.com', @Body)",
                                         New Hashtable From {{"@Body", Encoding.UTF8.GetBytes("<p>Your account is due.</p>")}})
        Dim lstDebtors As New List(Of Long)
        For Each sName As String In {"North Stores", "South Stores"}
            ' The name serves as both DebtorNo and DebtorName.
            lstDebtors.Add(Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES (@Name, @Name)", New Hashtable From {{"@Name", sName}}))
            Insert("INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress]) VALUES (0, @Debtor, @Type, @Address)",
                   New Hashtable From {{"@Debtor", lstDebtors.Last}, {"@Type", CInt(ReferenceType.Debtor)}, {"@Address", sName.Split(" "c)(0).ToLower & "@stores.example"}})
        Next

        Dim tcpListener As New TcpListener(IPAddress.Loopback, cSmtpPort)
        tcpListener.Start()
        Try
            ' Reads two SMTP sessions one after the other on a background task and joins their
            ' transcripts, while this thread logs and sends the mails.
            Dim tskMail As Task(Of String) = Task.Run(Function() ServerTests.ReceiveOneMail(tcpListener) & ServerTests.ReceiveOneMail(tcpListener))
            Using typDocumentLog As New DBStructure.clsEmailLog.DocumentTemplate(Client.Mod_Start.gtypConnection)
                For Each lDebtorID As Long In lstDebtors
                    ' Logs one e-mail for each debtor from the template; nothing is sent until the
                    ' mail server runs.
                    Assert.True(typDocumentLog.EmailDocumentTemplate(lTemplateID, lDebtorID))
                Next
            End Using
            ' Started only after both e-mails are logged, so it finds both.
            Call New SystemFunction.clsMailServer().Start()

            ' The 30-second bound makes a missing mail fail the test instead of hanging it.
            Assert.True(tskMail.Wait(30000))
            Assert.Contains("RCPT TO:<north@stores.example>", tskMail.Result)
            Assert.Contains("RCPT TO:<south@stores.example>", tskMail.Result)
            ' The <<DEBTORNAME>> placeholder in the template's subject is expected to be replaced
            ' by the debtor's name.
            Assert.Contains("Subject: Reminder for South Stores", tskMail.Result)
            Dim sHeaders As String = "SELECT [EmailLogHeader].[StatusID] FROM [EmailLogHeader] INNER JOIN [EmailLogLines] ON [EmailLogLines].[HeaderID] = [EmailLogHeader].[ID] WHERE [EmailLogLines].[NumField1] = @Template"
            ' Each header is found through its log lines, whose NumField1 holds the template ID.
            ' WaitFor is given a function so the status can be read again, because headers are
            ' completed after sending.
            Assert.True(ServerTests.WaitFor(Function() Connector.GetDataSet(sHeaders, "Table", New Hashtable From {{"@Template", lTemplateID}}).Tables(0).Rows.Cast(Of DataRow).Count(Function(r) CLng(r(0)) = ParamID("EMAILLOG_STATUS", EnumEmailLogStatus.Complete)) = 2))
        Finally
            tcpListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TwoConsignmentEventsAreEmailedAsNotificationsToTheirDebtorsByTheMailServer()
        ' The set-up screens' rows: events and notifications on, the consignment-created event type with
        ' its data query, the e-mail delivery, the generic notification template, and per debtor its
        ' address, its consignment and its event set-up.
        For Each sPreference As String In {"ENABLE_EVENTS", "CREATE_NOTIFICATIONS", "PROCESS_NOTIFICATIONS"}
            ' Each preference is set to the ID of the YESNO Param row whose NumField1 is 1.
            Insert("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) VALUES (@Name, @Yes)", New Hashtable From {{"@Name", sPreference}, {"@Yes", ParamID("YESNO", 1)}})
            ' Resets the preference so the row just inserted is used.
            DBStructure.clsClientPreferences.ResetPref(Client.Mod_Start.gtypConnection, sPreference)
        Next
        Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [NumField1], [TextField1]) VALUES (@Param, @Code, @Value, @Text)"
        ' TextField1 names the SQL_Statements row below, EVENT_NOTIFY, as the event's data query.
        Dim lEventTypeID As Long = Insert(sParam, New Hashtable From {{"@Param", "EVENTTYPE"}, {"@Code", "CONSIGNMENT_CREATED"}, {"@Value", CInt(eEventType.ConsignmentCreated)}, {"@Text", "EVENT_NOTIFY"}})
        Dim lDeliveryTypeID As Long = Insert(sParam, New Hashtable From {{"@Param", "NOTIFICATION_DELIVERYTYPE"}, {"@Code", "EMAIL"}, {"@Value", CInt(eNotificationDeliveryType.Email)}, {"@Text", ""}})
        Dim lDataTypeID As Long = Insert(sParam, New Hashtable From {{"@Param", "NOTIFICATION_DATATYPE"}, {"@Code", "PDF"}, {"@Value", CInt(eNotificationDataType.PDF)}, {"@Text", ""}})
        ' %ConsignmentID% is filled with the event's consignment, giving its debtor and ID.
        Insert("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement]) VALUES ('EVENT_NOTIFY', 'SELECT [DebtorID], [ID] AS [ConsignmentID] FROM [TMS_Consignment] WHERE [ID] = %ConsignmentID%')")
        ' TemplateForID is the Param ID of the Generic mailing type, and the subject carries
        ' <<CONSIGNMENT_NUMBER>>.
        Dim lTemplateID As Long = Insert("INSERT INTO [EmailDocumentTemplate] ([TemplateName], [TemplateForID], [Subject], [Sender], [Active], [TemplateContent_HTML]) VALUES ('Consignment created', @Generic, 'Consignment <<CONSIGNMENT_NUMBER>> created', 'office@example.com', 1, @Body)",
                                         New Hashtable From {{"@Generic", ParamID("EXPORT_MAILING_TYPE", EnumEmailAndExportType.Generic)}, {"@Body", Encoding.UTF8.GetBytes("<p>Your consignment is booked.</p>")}})
        Dim lstConsignments As New List(Of Long)
        For Each sName As String In {"East Stores", "West Stores"}
            Dim lDebtorID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES (@Name, @Name)", New Hashtable From {{"@Name", sName}})
            ' IsDefault marks this as the debtor's default address.
            Insert("INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress], [IsDefault]) VALUES (0, @Debtor, @Type, @Address, 1)",
                   New Hashtable From {{"@Debtor", lDebtorID}, {"@Type", CInt(ReferenceType.Debtor)}, {"@Address", sName.Split(" "c)(0).ToLower & "@stores.example"}})
            ' The number is "CN" plus the first letter of the name, so "West Stores" gives CNW, as
            ' checked in the subject below.
            lstConsignments.Add(Insert("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID]) VALUES (@No, @Debtor)", New Hashtable From {{"@No", "CN" & sName(0)}, {"@Debtor", lDebtorID}}))
            ' Ties each debtor to the event type, PDF data, e-mail delivery and the template;
            ' notifications follow from this set-up.
            Insert("INSERT INTO [EventSetup] ([DebtorID], [EventTypeID], [DataTypeID], [DeliveryTypeID], [EmailTemplateID]) VALUES (@Debtor, @EventType, @DataType, @DeliveryType, @Template)",
                   New Hashtable From {{"@Debtor", lDebtorID}, {"@EventType", lEventTypeID}, {"@DataType", lDataTypeID}, {"@DeliveryType", lDeliveryTypeID}, {"@Template", lTemplateID}})
        Next
        ' Resets the Param lists so the three new Param rows are read again.
        DBStructure.clsParamVar.Reset(Client.Mod_Start.gtypConnection)

        Dim tcpListener As New TcpListener(IPAddress.Loopback, cSmtpPort)
        tcpListener.Start()
        Try
            Dim tskMail As Task(Of String) = Task.Run(Function() ServerTests.ReceiveOneMail(tcpListener) & ServerTests.ReceiveOneMail(tcpListener))
            For Each lConsignmentID As Long In lstConsignments
                ' One consignment-created event per consignment, each with its own new GUID.
                Assert.True(DBStructure.clsEvent.CreateConsignmentEvent(eEventType.ConsignmentCreated, lConsignmentID, 0, 0, Guid.NewGuid, Client.Mod_Start.gtypConnection))
            Next
            ' Exactly two notifications are expected, one per event and debtor set-up.
            Assert.Equal(2, DBStructure.clsCreateNotification.CreateNotifications(Client.Mod_Start.gtypConnection).NotificationsCreated)
            Assert.Equal(2, DBStructure.clsProcessNotification.ProcessNotifications(Client.Mod_Start.gtypConnection).NotificationsProcessed)
            Call New SystemFunction.clsMailServer().Start()

            ' On a timeout, the handler's message history becomes the assertion message.
            Assert.True(tskMail.Wait(30000), Client.Mod_Start.gchlHandler.GetMessageHistory())
            Assert.Contains("RCPT TO:<east@stores.example>", tskMail.Result)
            Assert.Contains("RCPT TO:<west@stores.example>", tskMail.Result)
            Assert.Contains("Subject: Consignment CNW created", tskMail.Result)
        Finally
            tcpListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TwoSmsOfAManifestAreSentByTheServersSmsTaskToTheProviderAndTheLinesMarked()
        ' The SMS set-up screens' rows: the provider and its set-up (this machine's stand-in), the
        ' manifest document type with its merge query (named by TextField1) and recipients query
        ' (TextField21), the template, and the mobile number format.
        Dim lProviderID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [TextField1]) VALUES ('SMS_PROVIDER', 'MESSAGEMEDIA', 'clsSendSMS_MessageMedia')")
        ' NumField1 points at the provider row, TextField1 is the user name checked below, and
        ' TextField2 is the provider's address.
        Dim lSetupID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [NumField1], [TextField1], [TextField2]) VALUES ('SMS_SETUP', 'MAIN', @Provider, 'lantavia', @Address)",
                                      New Hashtable From {{"@Provider", lProviderID}, {"@Address", "127.0.0.1:" & cSmsPort}})
        ' The name '372' matches TextField1 of the EXPORT_MAILING_TYPE row below, which makes this
        ' the manifest's merge query.
        Insert("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement]) VALUES ('372', 'SELECT [ID], [ManifestNumber] FROM [TMS_Manifest]')")
        ' %DocumentID_2% receives the manifest line ID that CreateSMSLog is given, so each line
        ' yields its consignment's telephone number.
        Dim lRecipientsID As Long = Insert("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement]) VALUES ('SMS_MANIFEST_RECEIVER', @SQL)",
                                           New Hashtable From {{"@SQL", "SELECT [TelephoneNo] FROM [Telephone] INNER JOIN [TMS_ManifestLine] ON [TMS_ManifestLine].[ConsignmentID] = [Telephone].[ReferenceID] WHERE [TMS_ManifestLine].[ID] = %DocumentID_2%"}})
        ' TextField21 holds the recipients statement's ID as text.
        Dim lTypeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [NumField1], [TextField1], [TextField21]) VALUES ('EXPORT_MAILING_TYPE', '372', 372, '372', @Recipients)",
                                     New Hashtable From {{"@Recipients", CStr(lRecipientsID)}})
        Insert("INSERT INTO [SMSTemplate] ([TemplateForID], [Message], [SMSSetupID], [Active]) VALUES (@Type, 'Manifest <<ManifestNumber>> is on its way to you.', @Setup, 1)",
               New Hashtable From {{"@Type", lTypeID}, {"@Setup", lSetupID}})
        ' Going by the expected numbers, a leading 04 becomes 614, so 0412 009101 is sent as 61412
        ' 009101.
        Insert("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('MOBILE_FORMATS', 'AU', '04', '614')")
        ' Without this preference set to yes, no SMS task runs.
        Insert("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) VALUES ('PROCESS_SMS_REQUESTS', @Yes)", New Hashtable From {{"@Yes", ParamID("YESNO", 1)}})
        ' Saved as its screens save them: the lists read so far in this process are read again.
        DBStructure.clsParamVar.Reset(Client.Mod_Start.gtypConnection)
        ' A manifest of three consignments, two receivers with a mobile number and one with a landline only.
        Dim lManifestID As Long = Insert("INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('MSMS1')")
        Dim lstLines As New List(Of Long)
        For Each lConsignmentID As Long In {9101, 9102, 9103}
            lstLines.Add(Insert("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID]) VALUES (@Manifest, @Consignment)", New Hashtable From {{"@Manifest", lManifestID}, {"@Consignment", lConsignmentID}}))
            ' Consignment 9103 gets the landline 02 9000 9103; the others get "0412 00" followed
            ' by their ID, for example 0412 009101.
            Insert("INSERT INTO [Telephone] ([ReferenceID], [TelephoneNo]) VALUES (@Consignment, @Number)", New Hashtable From {{"@Consignment", lConsignmentID}, {"@Number", If(lConsignmentID = 9103, "02 9000 9103", "0412 00" & lConsignmentID)}})
        Next

        Using typProvider As New SmsProvider.SmsProvider(cSmsPort)
            typProvider.Start()
            For Each lLineID As Long In lstLines
                ' One SMS log per manifest line, with the line ID as the extra argument.
                Assert.True(DBStructure.clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Manifest, lManifestID, Client.Mod_Start.gtypConnection, lLineID))
            Next
            ' The server's task pass sends the logged SMS.
            Assert.True(New clsServer().ProcessTalleRelTasks())

            ' Only two messages arrive, because the landline number is not sent.
            Assert.True(ServerTests.WaitFor(Function() typProvider.Messages.Count = 2))
            Assert.Equal({"61412 009101", "61412 009102"}, typProvider.Messages.Select(Function(m) m.DestinationNumber).OrderBy(Function(s) s))
            Assert.All(typProvider.Messages, Sub(m) Assert.Equal("Manifest MSMS1 is on its way to you.", m.Content))
            ' The user name comes from the SMS set-up's TextField1.
            Assert.Equal("lantavia", typProvider.Messages(0).UserName)
            Dim sLines As String = "SELECT [SMSLogLine].[StatusID], [ExternalMessageID] FROM [SMSLogLine] INNER JOIN [SMSLog] ON [SMSLog].[ID] = [SMSLogLine].[SMSLogID] WHERE [SMSLog].[DocumentID] = @Manifest"
            Dim htManifest As New Hashtable From {{"@Manifest", lManifestID}}
            ' Lines count as sent only when their status is the Param ID for Send_Successful.
            Assert.True(ServerTests.WaitFor(Function() Connector.GetDataSet(sLines, "Table", htManifest).Tables(0).Rows.Cast(Of DataRow).Count(Function(r) CLng(r(0)) = ParamID("EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Send_Successful)) = 2))
            ' The provider's message IDs are expected to be stored as ExternalMessageID, compared
            ' as sorted lists.
            Assert.Equal(typProvider.Messages.Select(Function(m) m.MessageID).OrderBy(Function(s) s),
                         Connector.GetDataSet(sLines, "Table", htManifest).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(1).ToString).OrderBy(Function(s) s))
            ' The manifest's lines are marked notified (MANIFEST_SMS_STATUS 1).
            Assert.True(ServerTests.WaitFor(Function() Connector.GetDataSet("SELECT [SMSStatusID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @Manifest", "Table", htManifest).Tables(0).Rows.Cast(Of DataRow).
                                                      Count(Function(r) CLng(r(0)) = ParamID("MANIFEST_SMS_STATUS", EnumManifestSmsStatus.ManifestNotifySent)) = 2))
            ' The logs: the two sent Complete, the landline's without a number to send to Incomplete (its bad address).
            Assert.Equal({ParamID("EMAILLOG_STATUS", EnumEmailLogStatus.Complete), ParamID("EMAILLOG_STATUS", EnumEmailLogStatus.Complete), ParamID("EMAILLOG_STATUS", EnumEmailLogStatus.Incomplete)},
                         Connector.GetDataSet("SELECT [StatusID] FROM [SMSLog] WHERE [DocumentID] = @Manifest ORDER BY [DocumentID_2]", "Table", htManifest).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))))
        End Using
    End Sub

End Class
