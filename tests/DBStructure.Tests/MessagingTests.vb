' Runs the client's messaging, notification, transfer, sync, import and printing routines end to
' end, each test against a database of its own that the constructor creates and seeds with one
' debtor and two addresses. Each test writes the set-up rows straight into the tables, calls one
' DBStructure routine through the shared gtypConnection, and then reads the resulting rows, files
' or logs back. Shared helpers build the repeated set-up: event and notification types, mail
' templates, report forms, import templates and temporary folders. The FTP and SFTP tests start a
' real local server process, wait until its port accepts connections, and kill it in a Finally
' block.
Imports Client
Imports LANTAVIA.Enums

''' <summary>
''' Messaging through the client's connection: a document template queued in the e-mail
''' log for a debtor, then made into the debtor's e-mail as the server's mail pass does; a
''' consignment event made into a notification for the debtor's event set-up, and for one set-up
''' that names both the debtor and a sender/receiver, one recipient each.
''' </summary>
Public Class MessagingTests

    ''' <summary>
    ''' Shared across every instance, so each new instance gets the next number and the database
    ''' name built from it differs from every earlier one in this process.
    ''' </summary>
    Private Shared _iTest As Integer
    ''' <summary>
    ''' Identity of the debtor that the constructor inserts. Tests use it for set-ups, consignments,
    ''' e-mail lines and recipient checks.
    ''' </summary>
    Private ReadOnly _lDebtorID As Long

    ''' <summary>
    ''' A database of its own per test (DBStructure caches parameters by database name), the seed user logged
    ''' in (the e-mail log's lists and number series come from the seed) and a debtor with two addresses.
    ''' </summary>
    Public Sub New()
        ' Runs once per instance; the next line turns the counter into the database name, such as
        ' MessagingTest1 and then MessagingTest2.
        _iTest += 1
        Dim sDatabase As String = "MessagingTest" & _iTest
        ' Everything after this call goes through gtypConnection, which is expected to point at
        ' the new database.
        StartWithNewDatabase(sDatabase)
        ' The login must succeed before any insert, because the e-mail log's lists and number
        ' series come from the seed data.
        Assert.True(gsecSecurity.Login("admin", "admin", False))

        With gtypConnection.dbcConnector
            ' The debtor's number and name are what the subject placeholders of the
            ' document-template test turn into: "D100" and "Harbour Traders".
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES (@No, @Name)", New Hashtable From {{"@No", "D100"}, {"@Name", "Harbour Traders"}}))
            ' Read straight after the insert so that it holds the new debtor's ID, before the
            ' address inserts below change Identity.
            _lDebtorID = .Identity
            ' Two addresses, so a test can check that both become receivers, in insert order, or
            ' that a default address chooses one of them.
            For Each sAddress As String In {"accounts@harbour.example", "owner@harbour.example"}
                ' ReferenceType is stored as its integer value. EmailTypeID 0 gives both rows the
                ' same e-mail type.
                Assert.True(.ExecSQL("INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress]) VALUES (0, @Debtor, @Type, @Address)",
                                     New Hashtable From {{"@Debtor", _lDebtorID}, {"@Type", CInt(ReferenceType.Debtor)}, {"@Address", sAddress}}))
            Next
        End With
    End Sub

    ''' <summary>
    ''' E-mail line statuses are stored as Param row IDs, not as enum values. This finds the
    ''' EMAILLOGDETAIL_STATUS row whose NumField1 equals the enum's integer, so the assertions
    ''' compare IDs with IDs.
    ''' </summary>
    Private Shared Function StatusID(ByVal eStatus As EnumEmailLogDetailStatus) As Long
        Return CLng(Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'EMAILLOGDETAIL_STATUS' AND [NumField1] = @Value", New Hashtable From {{"@Value", CInt(eStatus)}}))
    End Function

    ''' <summary>The letter as the template screen saves it.</summary>
    Private Shared Function AddTemplate(ByVal bActive As Boolean) As Long
        ' The subject carries the <<DEBTORNO>> and <<DEBTORNAME>> placeholders; for the seeded
        ' debtor it must come out as "Account D100 of Harbour Traders". The HTML body is stored as
        ' UTF-8 bytes, and Active is written as 1 or 0 from bActive.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [DocumentTemplate] ([Template_Code], [Active], [Subject], [Sender], [TemplateContent_HTML]) VALUES ('LETTER', @Active, @Subject, @Sender, @Body)",
                                                        New Hashtable From {{"@Active", If(bActive, 1, 0)}, {"@Subject", "Account <<DEBTORNO>> of <<DEBTORNAME>>"}, {"@Sender", "office@example.com"}, {"@Body", Text.Encoding.UTF8.GetBytes("<p>Dear customer</p>")}}))
        ' The template's identity is returned at once, before any later insert changes Identity.
        Return gtypConnection.dbcConnector.Identity
    End Function

    ''' <summary>
    ''' Follows the document template from the e-mail log queue to a finished line with subject,
    ''' body, status and receivers.
    ''' </summary>
    <Fact>
    Public Sub DocumentTemplate_QueuedForADebtor_BecomesTheDebtorsEmailReadyToSend()
        Dim lTemplateID As Long = AddTemplate(True)

        Using typDocumentLog As New DBStructure.clsEmailLog.DocumentTemplate(gtypConnection)
            ' Queues the template for the debtor. It only writes the log header and line here; no
            ' e-mail content is built yet.
            Assert.True(typDocumentLog.EmailDocumentTemplate(lTemplateID, _lDebtorID))
        End Using
        ' The header takes the first number of the seeded running-number series, because this is
        ' the first header in a new database.
        Assert.Equal("EL000001", Scalar("SELECT [RunningNo] FROM [EmailLogHeader]"))
        ' The queued line points at the debtor through RefID and carries the template ID in
        ' NumField1, which is how the mail pass finds the template later.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [EmailLogLines] WHERE [RefID] = @Debtor AND [NumField1] = @Template", New Hashtable From {{"@Debtor", _lDebtorID}, {"@Template", lTemplateID}})))

        Using typEmailLog As New DBStructure.clsEmailLog(gtypConnection)
            ' Plays the server's mail pass: it turns each outstanding line into an e-mail.
            Assert.True(typEmailLog.CreateOutstandingEmail())
        End Using
        ' Only one line exists, so Rows(0) is the queued line.
        Dim drwLine As DataRow = gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [EmailLogLines]").Tables(0).Rows(0)
        ' Worked example of the placeholder fill: <<DEBTORNO>> becomes D100 and <<DEBTORNAME>>
        ' becomes Harbour Traders.
        Assert.Equal("Account D100 of Harbour Traders", drwLine("Subject"))
        ' The body is the template's UTF-8 bytes read back as text, unchanged.
        Assert.Equal("<p>Dear customer</p>", drwLine("Emailbody"))
        ' A line built without error is marked Ready; its status is compared as a Param row ID.
        Assert.Equal(StatusID(EnumEmailLogDetailStatus.Ready), CLng(drwLine("StatusID")))
        ' Both of the debtor's addresses become receivers. ORDER BY [ID] fixes the order as the
        ' order in which they were inserted.
        Assert.Equal({"accounts@harbour.example", "owner@harbour.example"},
                     gtypConnection.dbcConnector.GetDataSet("SELECT [EmailAddress] FROM [EmailLogLineAddress] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub

    ''' <summary>
    ''' Covers two failure paths: a run type the list does not have, and a line that cannot be
    ''' built.
    ''' </summary>
    <Fact>
    Public Sub EmailLog_WritesNothingForARunTypeItsListLacks_AndRejectsALineItCannotMakeOnce()
        ' 99 is cast to the enum only to give a run type missing from the list. The call must
        ' return False.
        Assert.False(DBStructure.clsEmailLog.CreateEmailLog(CType(99, EnumEmailLogRunType), _lDebtorID, gtypConnection, EnumEmailLogDetailRunType.Invoice))
        ' No header row may be left behind by the refused run type.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM [EmailLogHeader]")))

        ' An inactive letter cannot be made: its line is rejected, without receivers, and not tried again.
        Using typDocumentLog As New DBStructure.clsEmailLog.DocumentTemplate(gtypConnection)
            ' Queuing still succeeds for an inactive template; the failure only shows when the
            ' mail pass builds the line.
            Assert.True(typDocumentLog.EmailDocumentTemplate(AddTemplate(False), _lDebtorID))
        End Using
        Using typEmailLog As New DBStructure.clsEmailLog(gtypConnection)
            ' The pass as a whole returns True even though its only line fails.
            Assert.True(typEmailLog.CreateOutstandingEmail())
            ' The line that could not be built is marked Rejected instead of staying outstanding.
            Assert.Equal(StatusID(EnumEmailLogDetailStatus.Rejected), CLng(Scalar("SELECT [StatusID] FROM [EmailLogLines]")))
            ' The header's status row is checked through its Param description, which must read
            ' "Fail".
            Assert.Equal("Fail", Scalar("SELECT [Description] FROM [Param] WHERE [ID] = (SELECT [StatusID] FROM [EmailLogHeader])"))
            ' A rejected line gets no address rows.
            Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM [EmailLogLineAddress]")))
            ' Nothing is outstanding any more, so a second pass returns False: the rejected line
            ' is not tried again.
            Assert.False(typEmailLog.CreateOutstandingEmail())
        End Using
    End Sub

    ''' <summary>
    ''' The set-up screens' rows an event notification needs: events and notifications switched on,
    ''' the consignment-created event type with its data query sEventSQL, and the delivery and data
    ''' types it is sent by (their codes and enum values). The IDs of the event, delivery and data types.
    ''' </summary>
    Private Shared Function AddConsignmentEventTypes(ByVal sEventSQL As String, ByVal sDeliveryCode As String, ByVal eDelivery As eNotificationDeliveryType,
                                                     ByVal sDataCode As String, ByVal eData As eNotificationDataType) As Long()
        ' Each of the three preferences points at the seeded YESNO "Yes" row. The creation and
        ' processing runs only act when these are switched on.
        For Each sPreference As String In {"ENABLE_EVENTS", "CREATE_NOTIFICATIONS", "PROCESS_NOTIFICATIONS"}
            Insert("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) VALUES (@Name, @Yes)", New Hashtable From {{"@Name", sPreference}, {"@Yes", CLng(Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes'"))}})
        Next
        ' One statement shared by the three list rows below. NumField1 carries the enum value the
        ' code matches on, and NumField3 is set to 0 on each.
        Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [NumField1], [NumField3], [TextField1]) VALUES (@Param, @Code, @NumField1, 0, @TextField1)"
        ' The array order is fixed: event type, delivery type, data type. Callers index it as 0, 1
        ' and 2. The event type's TextField1 names the SQL_Statements row that is inserted next.
        Dim lIDs As Long() = {Insert(sParam, New Hashtable From {{"@Param", "EVENTTYPE"}, {"@Code", "CONSIGNMENT_CREATED"}, {"@NumField1", CInt(eEventType.ConsignmentCreated)}, {"@TextField1", "EVENT_CONSIGNMENT"}}),
                              Insert(sParam, New Hashtable From {{"@Param", "NOTIFICATION_DELIVERYTYPE"}, {"@Code", sDeliveryCode}, {"@NumField1", CInt(eDelivery)}, {"@TextField1", ""}}),
                              Insert(sParam, New Hashtable From {{"@Param", "NOTIFICATION_DATATYPE"}, {"@Code", sDataCode}, {"@NumField1", CInt(eData)}, {"@TextField1", ""}})}
        ' The event's data query. Its %ConsignmentID% token takes the event's consignment ID; in
        ' the SFTP test, 42 comes out in the file's second line.
        Insert("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement]) VALUES ('EVENT_CONSIGNMENT', @SQL)", New Hashtable From {{"@SQL", sEventSQL}})
        Return lIDs
    End Function

    ''' <summary>
    ''' One consignment event must give exactly one e-mail notification, even though two set-ups
    ''' name the same event type.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentEvent_BecomesOneEmailNotificationForTheDebtorsSetUp()
        With gtypConnection.dbcConnector
            ' The set-up screens' rows: events and notifications switched on, the event type naming its
            ' data query, the e-mail delivery and the debtor's event set-up with its e-mail template.
            Dim lTypeIDs As Long() = AddConsignmentEventTypes("SELECT [ID] AS [DebtorID], %ConsignmentID% AS [ConsignmentID] FROM [Debtor] WHERE [DebtorNo] = 'D100'", "EMAIL", eNotificationDeliveryType.Email, "PDF", eNotificationDataType.PDF)
            ' The three IDs are unpacked in the order AddConsignmentEventTypes returns them.
            Dim lEventTypeID As Long = lTypeIDs(0), lDeliveryTypeID As Long = lTypeIDs(1), lDataTypeID As Long = lTypeIDs(2)
            ' The template (of the events' mailing type, Generic) has a receiver type the debtor has no address of: its default address is taken.
            Assert.True(.ExecSQL("INSERT INTO [EmailDocumentTemplate] ([TemplateName], [TemplateForID], [Subject], [Active], [ReceiverEmailTypeID]) VALUES ('Consignment created', @Generic, 'Your consignment', 1, 7)",
                                 New Hashtable From {{"@Generic", Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = 302")}}))
            ' Read before the set-up inserts, which would otherwise change Identity.
            Dim lEmailTemplateID As Long = .Identity
            ' The second set-up names debtor ID _lDebtorID + 1, which this database does not hold.
            ' The event query only returns D100's row, and the test expects one notification, not
            ' two.
            For Each lSetupDebtorID As Long In {_lDebtorID, _lDebtorID + 1}
                Assert.True(.ExecSQL("INSERT INTO [EventSetup] ([DebtorID], [EventTypeID], [DataTypeID], [DeliveryTypeID], [EmailTemplateID]) VALUES (@Debtor, @EventType, @DataType, @DeliveryType, @Template)",
                                     New Hashtable From {{"@Debtor", lSetupDebtorID}, {"@EventType", lEventTypeID}, {"@DataType", lDataTypeID}, {"@DeliveryType", lDeliveryTypeID}, {"@Template", lEmailTemplateID}}))
            Next
            ' With a default address set, the template's receiver type that the debtor lacks falls
            ' back to this address. The recipient check below expects it alone.
            Assert.True(.ExecSQL("UPDATE [Email] SET [IsDefault] = 1 WHERE [EmailAddress] = 'accounts@harbour.example'"))

            ' Raises the consignment-created event for consignment 42. The other arguments are
            ' passed as 0 and a fresh GUID.
            Assert.True(DBStructure.clsEvent.CreateConsignmentEvent(eEventType.ConsignmentCreated, 42, 0, 0, Guid.NewGuid, gtypConnection))
            ' The event row is found by its consignment ID so that the notification can be checked
            ' against it.
            Dim lEventID As Long = CLng(Scalar("SELECT [ID] FROM [Event] WHERE [ConsignmentID] = 42"))

            ' One creation run over the unprocessed events; its result counts what it made and
            ' what failed.
            Dim typResult As DBStructure.clsCreateNotificationResult = DBStructure.clsCreateNotification.CreateNotifications(gtypConnection)
            Assert.Equal(1, typResult.NotificationsCreated)
            Assert.Equal(0, typResult.Exceptions)
            ' Single throws if the run made more or fewer than one notification row.
            Dim drwNotification As DataRow = .GetDataSet("SELECT * FROM [Notification]").Tables(0).Rows.Cast(Of DataRow).Single
            Assert.Equal(lEventID, CLng(drwNotification("EventID")))
            ' The notification takes its delivery type from the matched set-up, here the EMAIL
            ' row.
            Assert.Equal(lDeliveryTypeID, CLng(drwNotification("NotificationDeliveryTypeID")))
            ' Only the default address is a recipient, even though the debtor has two addresses.
            Assert.Equal({"accounts@harbour.example"}, .GetDataSet("SELECT [Email] FROM [NotificationRecipient] WHERE [NotificationID] = @ID AND [DebtorID] = @Debtor", "Table",
                                                                   New Hashtable From {{"@ID", drwNotification("ID")}, {"@Debtor", _lDebtorID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
            ' The event is processed: a second run makes nothing more.
            Assert.Equal(0, DBStructure.clsCreateNotification.CreateNotifications(gtypConnection).NotificationsCreated)
            ' The table still holds only the first notification, so the event was not turned into
            ' a second one.
            Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [Notification]")))
            ' Both preferences on: the event's notification is enabled, and the notification run sends it.
            Assert.Equal(1, DBStructure.clsProcessNotification.ProcessNotifications(gtypConnection).NotificationsProcessed)
        End With
    End Sub

    ''' <summary>
    ''' A set-up with both a debtor and a sender/receiver gives one recipient for each.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentEvent_BecomesOneFolderRecipientForTheDebtor_AndOneForTheSenderReceiver_OfTheSetUp()
        ' A folder set-up naming both the debtor and a sender/receiver.
        Dim lTypeIDs As Long() = AddConsignmentEventTypes("SELECT [ID] AS [DebtorID], %ConsignmentID% AS [ConsignmentID] FROM [Debtor] WHERE [DebtorNo] = 'D100'", "FOLDER", eNotificationDeliveryType.File, "PDF", eNotificationDataType.PDF)
        ' SenderReceiverID 7 is written as given; the expected recipients below carry 7 back. The
        ' folder 'out' is the set-up's FileLocation.
        Insert("INSERT INTO [EventSetup] ([DebtorID], [SenderReceiverID], [EventTypeID], [DataTypeID], [DeliveryTypeID], [FileLocation]) VALUES (@Debtor, 7, @EventType, @DataType, @DeliveryType, 'out')",
               New Hashtable From {{"@Debtor", _lDebtorID}, {"@EventType", lTypeIDs(0)}, {"@DataType", lTypeIDs(2)}, {"@DeliveryType", lTypeIDs(1)}})
        ' Same event as in the e-mail test: consignment-created for consignment 42.
        Assert.True(DBStructure.clsEvent.CreateConsignmentEvent(eEventType.ConsignmentCreated, 42, 0, 0, Guid.NewGuid, gtypConnection))

        ' A single notification is expected; both recipients hang off it.
        Assert.Equal(1, DBStructure.clsCreateNotification.CreateNotifications(gtypConnection).NotificationsCreated)
        ' One recipient each, both with the set-up's folder.
        Assert.Equal({"0|7|out", _lDebtorID & "|0|out"}, ReadLines("SELECT [DebtorID], [SenderReceiverID], [FileLocation] FROM [NotificationRecipient] WHERE [NotificationID] = (SELECT [ID] FROM [Notification]) ORDER BY [DebtorID]"))
    End Sub

    ''' <summary>
    ''' A local server started for a test (Debian's python3-pyftpdlib, openssh-server), killed by the
    ''' test; ready once its port answers.
    ''' </summary>
    Private Shared Function StartServer(ByVal sProgram As String, ByVal sArguments As String, ByVal iPort As Integer) As Process
        ' Both output streams are redirected so the server's console output does not mix with the
        ' test's.
        Dim prcServer As Process = Process.Start(New ProcessStartInfo(sProgram, sArguments) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        ' Asynchronous reading keeps draining both redirected pipes. A server that fills an unread
        ' pipe can block on its next write.
        prcServer.BeginErrorReadLine()
        prcServer.BeginOutputReadLine()
        ' Up to 50 tries, 200 ms apart, so a server gets roughly ten seconds to open its port.
        For iTry As Integer = 1 To 50
            Try
                ' Connects and closes at once. A successful connect means the port is listening,
                ' and the process is handed back.
                Call New Net.Sockets.TcpClient("127.0.0.1", iPort).Close()
                Return prcServer
            Catch ex As Net.Sockets.SocketException
                ' The connection was refused; wait and try again.
                Threading.Thread.Sleep(200)
            End Try
        Next
        ' The server never answered, so it is killed before the exception is thrown; otherwise it
        ' would outlive the test.
        prcServer.Kill()
        Throw New InvalidOperationException(sProgram & " did not start on port " & iPort)
    End Function

    Private Shared Function NewFolder(ByVal sName As String) As String
        ' A fixed name under the temp folder, so the same test reuses the same path on each run.
        ' Some names contain spaces.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "LANTAVIA " & sName)
        ' Deletes any earlier content recursively, so each run starts from an empty folder with no
        ' files left over.
        If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' Round trip through a real FTP server: upload by wildcard, download by wildcard, then a
    ''' refused login and a refused connection.
    ''' </summary>
    <Fact>
    Public Sub DataTransferAction_SendsAFileToAnFtpServerOnTheActionsPortAndFetchesItBack()
        ' The server's root, the local source and the local target are three separate fresh
        ' folders.
        Dim sServerRoot As String = NewFolder("FTP server"), sOutbox As String = NewFolder("FTP outbox"), sInbox As String = NewFolder("FTP inbox")
        ' The file name has a space in it, so the transfer must carry such names through
        ' unchanged.
        File.WriteAllText(Path.Combine(sOutbox, "manifest 7.csv"), "ManifestNo,Lines" & vbCrLf & "M7,2" & vbCrLf)
        Dim prcServer As Process = StartServer("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -w -u transfer -P secret -d """ & sServerRoot & """", 2121)
        Try
            ' The data transfer job's actions as its screen saves them: up into outbound, then back.
            Dim typUpload As New LANTAVIA.Entities.cls_DT_Action With {.IPAddress = "127.0.0.1", .PortNo = 2121, .Username = "transfer", .Password = "secret",
                                                                       .SourceDirectory = sOutbox, .SourceFile = "*.csv", .TargetDirectory = "outbound"}
            ' SourceFile "*.csv" picks up the file in the outbox; TargetDirectory "outbound" is
            ' relative to the server's root.
            Assert.True(DBStructure.clsDTFTP.Upload(gtypConnection, typUpload))
            ' The upload has to create "outbound" under the server root and keep the content byte
            ' for byte, CRLF line ends included.
            Assert.Equal("ManifestNo,Lines" & vbCrLf & "M7,2" & vbCrLf, File.ReadAllText(Path.Combine(sServerRoot, "outbound", "manifest 7.csv")))

            Dim typDownload As New LANTAVIA.Entities.cls_DT_Action With {.IPAddress = "127.0.0.1", .PortNo = 2121, .Username = "transfer", .Password = "secret",
                                                                         .SourceDirectory = "outbound", .SourceFile = "*.csv", .TargetDirectory = sInbox}
            ' Now the remote "outbound" folder is the source and the local inbox is the target.
            Assert.True(DBStructure.clsDTFTP.Download(gtypConnection, typDownload))
            Assert.Equal("ManifestNo,Lines" & vbCrLf & "M7,2" & vbCrLf, File.ReadAllText(Path.Combine(sInbox, "manifest 7.csv")))

            ' A refused login fails with the server's answer in the log, a refused connection with why.
            typDownload.Password = "wrong"
            ' The server refuses the login, so Download returns False.
            Assert.False(DBStructure.clsDTFTP.Download(gtypConnection, typDownload))
            ' 530 is the FTP reply code for a login that was not accepted. The test expects the
            ' server's reply in the shared _sLog.
            Assert.Contains("530", DBStructure.clsDTFTP._sLog)
            ' Nothing listens on 2122, so the connection itself fails.
            typDownload.PortNo = 2122
            Assert.False(DBStructure.clsDTFTP.Download(gtypConnection, typDownload))
            ' _sLog now holds the connection failure text instead of the earlier reply.
            Assert.Contains("Unable to connect", DBStructure.clsDTFTP._sLog)
        Finally
            ' Kills the server even when an assertion above fails, so port 2121 is free for the
            ' next run.
            prcServer.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' A new row of the sync-configuration grid, saved with both last-sync IDs still 0.
    ''' </summary>
    <Fact>
    Public Sub SyncConfiguration_NewRowOfTheGridIsSavedWithNothingSyncedYet()
        ' The sync configurations grid: its table, a row added as the user adds one.
        Dim tblConfigs As DataTable = gtypConnection.dbcConnector.GetDataSet(DBStructure.clsSyncConfig.GetSQL_SyncConfig(gtypConnection, " WHERE 1 = 0")).Tables(0)
        ' Kept as a string so it can be compared with the saved GUID column's text.
        Dim sGuid As String = Guid.NewGuid.ToString
        ' The values are positional and must follow the column order of GetSQL_SyncConfig's query.
        ' The leading 0 is an ID that the save must replace.
        tblConfigs.Rows.Add(0, "DBStructure.cls_ParamSync", 0, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, 1, sGuid, 100, 50, 0, DBNull.Value, 15, 0)

        ' The message history is passed as the assertion's message, so a failure shows the
        ' handler's messages.
        Assert.True(DBStructure.clsSyncConfig.UpdateSyncConfigs(tblConfigs, gtypConnection), gchlHandler.GetMessageHistory())
        Dim drwSaved As DataRow = gtypConnection.dbcConnector.GetDataSet("SELECT * FROM [SyncConfig]").Tables(0).Rows.Cast(Of DataRow).Single
        ' After the save, the in-memory row's ID must equal the new database ID, so the grid row
        ' holds the real key.
        Assert.Equal(CLng(drwSaved("ID")), CLng(tblConfigs.Rows(0)("ID")))
        ' The saved columns are compared as strings, so numbers such as 100 and 50 are matched
        ' through their text.
        Assert.Equal({"DBStructure.cls_ParamSync", sGuid, "100", "50", "0", "0"},
                     {drwSaved("ClassName"), drwSaved("GUID"), drwSaved("ChunkSizeGET"), drwSaved("ChunkSizePOST"), drwSaved("LastPostSyncID"), drwSaved("LastGetSyncID")}.Select(Function(o) o.ToString))
    End Sub

    ''' <summary>
    ''' Carries a Param list's rows to a second database through the sync code, with one class that
    ''' cannot be resolved and one row without a GUID.
    ''' </summary>
    <Fact>
    Public Sub SyncConfiguration_OfAParamList_TakesItsChangedRowsIntoAnotherDatabase()
        ' Two sync configurations made as cls_SyncConfig, with a direction and an interval: the SYNC_TEST list's, and one whose class cannot be had.
        Dim lDirectionID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2]) VALUES ('SYNC_DIRECTION', 'DOWN', 'Server to client', 'Server', 'Client')")
        ' Two configurations are inserted; the second names a class that cannot be loaded, so it
        ' must be left out on reading.
        For Each sClassName As String In {"Param.SYNC_TEST", "DBStructure.cls_NoSuchClass"}
            Assert.True(DBStructure.clsSyncConfig.InsertSyncConfig(New DBStructure.cls_SyncConfig With {.FullClassName = sClassName, .GUID = Guid.NewGuid, .Active = True, .SyncDirectionParamID = lDirectionID, .SyncInterval = 15}, gtypConnection))
        Next
        ' Two rows of the list, and a third without a GUID.
        For Each sCode As String In {"NORTH", "SOUTH", "WEST"}
            ' NumField1 7 and the description built from the code give each row a value to check
            ' on the target. WEST gets a NULL GUID.
            Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [GUID], [UpdateDateTimeOffset]) VALUES ('SYNC_TEST', @Code, @Description, 7, @Guid, SYSDATETIMEOFFSET())",
                   New Hashtable From {{"@Code", sCode}, {"@Description", sCode & " depot"}, {"@Guid", If(sCode = "WEST", DBNull.Value, CObj(Guid.NewGuid.ToString))}})
        Next

        ' The configuration that cannot be had is reported and left out; the list's is valid.
        Dim typConfig As DBStructure.cls_SyncConfig = DBStructure.clsSyncConfig.GetSyncConfigs(gtypConnection).Single
        ' The dropped configuration is reported by its class name in the message history.
        Assert.Contains("Unable to retrieve class object for DBStructure.cls_NoSuchClass", gchlHandler.GetMessageHistory())
        ' The returned configuration resolved its class, so its status is Valid.
        Assert.Equal(SyncConfigStatus.Valid, typConfig.SyncConfigStatus)
        ' The rows changed since the last sync, carried to the other database in the sync's wrapper as JSON.
        Dim typChanged As New LANTAVIA.Entities.cls_Sync.SyncResultWrapper With {.Data = typConfig.SyncConfigClassMethod.GetDataToSync(gtypConnection, typConfig, 0, Guid.Empty, 0, New List(Of LANTAVIA.Entities.cls_Sync.SyncFilter), typConfig.LastGetSyncDateTime, False)}
        ' A serialize/deserialize round trip through Newtonsoft.Json, so the target receives what
        ' came through JSON, not the original objects.
        typChanged = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LANTAVIA.Entities.cls_Sync.SyncResultWrapper)(Newtonsoft.Json.JsonConvert.SerializeObject(typChanged))
        ' Switches to a new database, the sync's other side. The SyncUpdate call and the reads
        ' below run against it.
        StartWithNewDatabase("MessagingTestSyncTarget")
        ' The rows before the one without a GUID are written; that one is reported, and the call gives no results.
        Assert.Null(typConfig.SyncConfigClassMethod.SyncUpdate(gtypConnection, typChanged.Data.Data, typConfig, False))
        ' The row with the NULL GUID stops the update with this message.
        Assert.Contains("SyncUpdate: Unrecognized Guid format.", gchlHandler.GetMessageHistory())
        ' NORTH and SOUTH reach the target with list, code, description and NumField1 intact.
        ' WEST, inserted last, does not.
        Assert.Equal({"SYNC_TEST|NORTH|NORTH depot|7", "SYNC_TEST|SOUTH|SOUTH depot|7"}, ReadLines("SELECT [Param], [Code], [Description], [NumField1] FROM [Param] WHERE [Param] = 'SYNC_TEST' ORDER BY [Code]"))
    End Sub

    ''' <summary>
    ''' Starts a command-line tool, waits for it to finish and returns its standard output. Used for
    ''' ssh-keygen.
    ''' </summary>
    Private Shared Function Run(ByVal sProgram As String, ByVal sArguments As String) As String
        Using prcTool As Process = Process.Start(New ProcessStartInfo(sProgram, sArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' The whole output is read before WaitForExit. The other order can hang if the tool
            ' fills the pipe and waits for it to be read.
            Dim sOutput As String = prcTool.StandardOutput.ReadToEnd
            prcTool.WaitForExit()
            Return sOutput
        End Using
    End Function

    ''' <summary>
    ''' Full path of an FTP notification over SFTP: key-based login to a local sshd, a CSV file
    ''' built from the set-up's fields, and a log entry.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentEvent_IsSentAsACsvFileToAnSftpServer()
        ' An SSH server on this machine (openssh-server) that knows the notification's key; the
        ' upload's file comes back from its folder.
        Dim sServer As String = NewFolder("SFTP").Replace(" ", "-")
        Directory.CreateDirectory(sServer)
        Directory.CreateDirectory(Path.Combine(sServer, "upload"))
        ' sshd refuses to start without its privilege-separation directory, which may be missing
        ' in a container.
        Directory.CreateDirectory("/run/sshd")
        For Each sKey As String In {"host_key", "client_key"}
            ' ssh-keygen will not overwrite an existing key file without asking, so keys from an
            ' earlier run are deleted first.
            If File.Exists(Path.Combine(sServer, sKey)) Then File.Delete(Path.Combine(sServer, sKey))
            ' An ed25519 key with an empty passphrase (-N ""), written quietly (-q), so no prompt
            ' can block the run.
            Run("ssh-keygen", "-q -t ed25519 -N """" -f " & Path.Combine(sServer, sKey))
        Next
        ' Only the client key's public half may log in.
        File.Copy(Path.Combine(sServer, "client_key.pub"), Path.Combine(sServer, "authorized_keys"), True)
        File.WriteAllText(Path.Combine(sServer, "sshd_config"), String.Join(vbLf, "Port 2222", "ListenAddress 127.0.0.1", "HostKey " & sServer & "/host_key",
                                                                         "AuthorizedKeysFile " & sServer & "/authorized_keys", "PidFile " & sServer & "/sshd.pid", "PasswordAuthentication no",
                                                                         "StrictModes no", "UsePAM no", "Subsystem sftp internal-sftp") & vbLf)
        ' ssh-keygen -l prints the key size, then the fingerprint, then the rest. Split on spaces
        ' and taking element 1 keeps just the SHA256 fingerprint.
        Dim sFingerprint As String = Run("ssh-keygen", "-l -E sha256 -f " & sServer & "/host_key.pub").Split(" "c)(1)
        ' -D keeps sshd in the foreground, so the Process object is the server and Kill stops it;
        ' -e sends its log to standard error.
        Dim prcServer As Process = StartServer("/usr/sbin/sshd", "-D -e -f " & sServer & "/sshd_config", 2222)
        Try
            With gtypConnection.dbcConnector
                ' The set-up screens' rows: events on, the event type and its data
                ' query, delivery by FTP as a flat file, and the debtor's event set-up naming the SFTP
                ' server, its key and the file, which holds the consignment and the debtor.
                Dim lTypeIDs As Long() = AddConsignmentEventTypes("SELECT [ID] AS [DebtorID], [DebtorNo], %ConsignmentID% AS [ConsignmentID] FROM [Debtor] WHERE [DebtorNo] = 'D100'", "FTP", eNotificationDeliveryType.FTP, "FLATFILE", eNotificationDataType.FlatFile)
                ' The IDs are unpacked in AddConsignmentEventTypes' fixed order.
                Dim lEventTypeID As Long = lTypeIDs(0), lDeliveryTypeID As Long = lTypeIDs(1), lDataTypeID As Long = lTypeIDs(2)
                ' The private key's full text is stored in the set-up.
                Dim sKey As String = File.ReadAllText(Path.Combine(sServer, "client_key"))
                ' The key and the fingerprint are passed through gEncryption.Encrypt before the
                ' set-up row is written with them.
                DBStructure.gEncryption.Encrypt(sKey)
                DBStructure.gEncryption.Encrypt(sFingerprint)
                ' The URL's path is the absolute upload folder, because sServer begins with a
                ' slash. The user is the account running the test, whose key sshd accepts. The
                ' file name template CONSIGNMENT_<<CONSIGNMENTID>> with extension csv should give
                ' CONSIGNMENT_42.csv.
                Assert.True(.ExecSQL("INSERT INTO [EventSetup] ([DebtorID], [EventTypeID], [DataTypeID], [DeliveryTypeID], [Url], [UserName], [UseSFTPFlag], [SFTPPrivateKey], [SFTPServerFingerprint], [FileName], [FileExtension], [FileIncludesHeaders], [FieldSeparator]) " &
                                     "VALUES (@Debtor, @EventType, @DataType, @DeliveryType, @Url, @User, 1, @Key, @Fingerprint, 'CONSIGNMENT_<<CONSIGNMENTID>>', 'csv', 1, ',')",
                                     New Hashtable From {{"@Debtor", _lDebtorID}, {"@EventType", lEventTypeID}, {"@DataType", lDataTypeID}, {"@DeliveryType", lDeliveryTypeID},
                                                         {"@Url", "sftp://127.0.0.1:2222" & sServer & "/upload"}, {"@User", Environment.UserName}, {"@Key", sKey}, {"@Fingerprint", sFingerprint}}))
                ' Read before the field inserts below change Identity.
                Dim lSetupID As Long = .Identity
                ' The file's columns, in this order: an available field for the event type, then
                ' its place in this set-up.
                For Each sField As String In {"ConsignmentID", "DebtorNo"}
                    Assert.True(.ExecSQL("INSERT INTO [EventFieldAvailable] ([EventTypeID], [FieldName]) VALUES (@EventType, @Field)", New Hashtable From {{"@EventType", lEventTypeID}, {"@Field", sField}}))
                    ' .Identity here is the available field just inserted, because the Hashtable
                    ' is built before this ExecSQL runs. OrderPosition reuses that ID, so
                    ' ConsignmentID sorts before DebtorNo.
                    Assert.True(.ExecSQL("INSERT INTO [EventFieldSetup] ([EventFieldID], [EventSetupID], [EventTypeID], [OrderPosition]) VALUES (@Field, @Setup, @EventType, @Field)",
                                         New Hashtable From {{"@Field", .Identity}, {"@Setup", lSetupID}, {"@EventType", lEventTypeID}}))
                Next

                ' The event becomes a notification for the FTP set-up, and the notification run exports it.
                Assert.True(DBStructure.clsEvent.CreateConsignmentEvent(eEventType.ConsignmentCreated, 42, 0, 0, Guid.NewGuid, gtypConnection))
                ' One notification, for the single FTP set-up.
                Assert.Equal(1, DBStructure.clsCreateNotification.CreateNotifications(gtypConnection).NotificationsCreated)
                ' Processing sends the notification, which uploads the file over SFTP.
                Assert.Equal(1, DBStructure.clsProcessNotification.ProcessNotifications(gtypConnection).NotificationsProcessed)
            End With
            ' The header line comes from FileIncludesHeaders. Text values are quoted and the
            ' number is not: 42 from the event, "D100" from the data query.
            Assert.Equal({"""ConsignmentID"",""DebtorNo""", "42,""D100"""}, File.ReadAllLines(Path.Combine(sServer, "upload", "CONSIGNMENT_42.csv")))
            ' The notification log records the upload's outcome in its Response column.
            Assert.Equal("SFTP Upload succeeded", Scalar("SELECT [Response] FROM [NotificationLog]"))
        Finally
            ' Kills sshd even when an assertion fails, so port 2222 is free again.
            prcServer.Kill()
        End Try
    End Sub


    ''' <summary>
    ''' A saved import template run over a CSV with a header and two data lines, ending in two
    ''' product rows.
    ''' </summary>
    <Fact>
    Public Sub ImportTemplate_IsSavedAndRunOnATwoLineProductFile()
        With gtypConnection.dbcConnector
            ' False: only the product-code and description fields, no mapped unit.
            Dim lTemplateID As Long = AddProductImportTemplate(False)

            Dim sFile As String = Path.Combine(NewFolder("Import"), "products.csv")
            ' The header cells must match the template fields' file columns, "Product Code" and
            ' "Description".
            File.WriteAllText(sFile, "Product Code,Description" & vbCrLf & "P100,Pallet wrap" & vbCrLf & "P200,Carton tape" & vbCrLf)
            ' The destination type must match the one the template's destination row carries in
            ' NumField10.
            Using typImport As New DBStructure.clsImport(enumImportGenDestinationType.ProductData, gtypConnection)
                typImport.TemplateID = lTemplateID
                ' Reads the CSV into the import's working table.
                Assert.True(typImport.LoadInputFile(sFile))
                ' Applies the template to the loaded table; this run passes a grid view.
                Assert.True(typImport.ProcessImportedTable(New LANTAVIAGrid.XtraDBGridView))
                ' The saved products are read back below. The message history explains a failed
                ' save.
                Assert.True(typImport.SaveImportedTable(True), gchlHandler.GetMessageHistory())
            End Using
            ' The product code and short description come from the file's two columns, one product
            ' per data line.
            Assert.Equal({"P100 Pallet wrap", "P200 Carton tape"}, .GetDataSet("SELECT [Code], [ShortDescription] FROM [Product] ORDER BY [Code]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString))
        End With
    End Sub

    ''' <summary>
    ''' The import set-up screens' rows (Param lists): the data types, the product code and
    ''' description column types (the code's match, a product ID, kept in the working column
    ''' ProductID), the product data destination, and the template: its name and two fields; with
    ''' bWithMappedUnit, a third field Unit whose values the list IMPORT_MAP_UOM maps ("ctn" to CARTON).
    ''' </summary>
    Private Shared Function AddProductImportTemplate(ByVal bWithMappedUnit As Boolean) As Long
        ' Builds the import set-up as Param rows. Each row's ID feeds a later row, so the order of
        ' the calls is fixed.
        With gtypConnection.dbcConnector
            ' One statement for every list. NumField1 to NumField3 and NumField10 carry the links
            ' between rows, and TextField1 or TextField3 carries a text, depending on the list.
            Dim sParam As String = "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [NumField3], [NumField10], [TextField1], [TextField2], [TextField3], [TextField4], [TextField5], [FlagField1], [FlagField2]) " &
                                   "VALUES (@Param, @Code, @Code, @NumField1, @NumField2, @NumField3, @NumField10, @TextField1, '', @TextField3, '', '', 0, 0)"
            ' Inserts one Param row and returns its identity. Enum arguments widen to Long here.
            Dim fnParam As Func(Of String, String, Long, Long, Long, Integer, String, Long) =
                Function(sList, sCode, lNum1, lNum2, lNum3, iNum10, sText)
                    ' Template fields keep their file column in TextField1; every other list keeps
                    ' its text in TextField3, such as the ProductID working column.
                    Assert.True(.ExecSQL(sParam, New Hashtable From {{"@Param", sList}, {"@Code", sCode}, {"@NumField1", lNum1}, {"@NumField2", lNum2}, {"@NumField3", lNum3}, {"@NumField10", iNum10},
                                                                      {"@TextField1", If(sList = "IMPORT_TEMPLATE_FIELDS", sText, "")}, {"@TextField3", If(sList = "IMPORT_TEMPLATE_FIELDS", "", sText)}}))
                    Return .Identity
                End Function
            ' The data-type rows: their IDs go into NumField2 of the column types.
            Dim lStringID As Long = fnParam("DATA_TYPE", "STRING", enumDataType.String, 0, 0, 0, "")
            Dim lNumberID As Long = fnParam("DATA_TYPE", "NUMBER", enumDataType.Number, 0, 0, 0, "")
            ' The product code column type, a number kept in the working column ProductID.
            Dim lCodeTypeID As Long = fnParam("IMPORT_TEMPLATE_COLUMN_TYPE", "PRODUCT_CODE", DBStructure.enumImportTemplateColumnType.ProductCode, lNumberID, 0, 0, "ProductID")
            Dim lDescriptionTypeID As Long = fnParam("IMPORT_TEMPLATE_COLUMN_TYPE", "PRODUCT_SHORT_DESC", DBStructure.enumImportTemplateColumnType.ProductShortDesc, lStringID, 0, 0, "")
            ' The destination's enum value goes into NumField10, not NumField1.
            Dim lDestinationID As Long = fnParam("IMPORT_GENERAL_DESTINATION_TYPE", "PRODUCT", 0, 0, 0, enumImportGenDestinationType.ProductData, "")
            ' The template name row points at the destination through NumField1.
            Dim lTemplateID As Long = fnParam("IMPORT_TEMPLATE_NAMES", "PRODUCTS", lDestinationID, 0, 0, 0, "")
            ' A template field: NumField1 is the template, NumField3 the column type, and the text
            ' is the file's column header.
            fnParam("IMPORT_TEMPLATE_FIELDS", "Product code", lTemplateID, 0, lCodeTypeID, 0, "Product Code")
            fnParam("IMPORT_TEMPLATE_FIELDS", "Description", lTemplateID, 0, lDescriptionTypeID, 0, "Description")
            ' Only the mapped-unit variant adds the third field and its mapping list.
            If bWithMappedUnit Then
                ' The mapping list's header; its ID becomes the Unit field's NumField2.
                Assert.True(.ExecSQL("INSERT INTO [ParamDescHeader] ([ParamName], [Description]) VALUES ('IMPORT_MAP_UOM', 'Units of the import files')"))
                Dim lMapListID As Long = .Identity
                ' The inner call inserts the CARTON unit first. Its ID becomes NumField1 of the
                ' "ctn" mapping row, so "ctn" maps to CARTON.
                fnParam("IMPORT_MAP_UOM", "ctn", fnParam("UNIT_OF_MEASURE", "CARTON", 0, 0, 0, 0, ""), 0, 0, 0, "")
                ' The Unit field has no column type (NumField3 0), only the mapping list in
                ' NumField2.
                fnParam("IMPORT_TEMPLATE_FIELDS", "Unit", lTemplateID, lMapListID, 0, 0, "Unit")
            End If
            ' Returns the template name row's ID, which the tests assign to TemplateID.
            Return lTemplateID
        End With
    End Function

    ''' <summary>
    ''' With all three columns present the template checks complete; removing the first row's unit
    ''' mapping deletes the only IMPORT_MAP_UOM row.
    ''' </summary>
    <Fact>
    Public Sub ImportTemplate_OfAFileWithAllItsColumns_ChecksComplete_AndAValueMappingOfACellIsRemoved()
        Dim sFile As String = Path.Combine(NewFolder("ImportMapped"), "products.csv")
        ' Both rows use the unit "ctn", which the template's mapping list maps to CARTON.
        File.WriteAllLines(sFile, {"Product Code,Description,Unit", "P100,Pallet wrap,ctn", "P200,Carton tape,ctn"})
        ' The object initializer sets TemplateID before any of the calls below use it.
        Using typImport As New DBStructure.clsImport(enumImportGenDestinationType.ProductData, gtypConnection) With {.TemplateID = AddProductImportTemplate(True)}
            Assert.True(typImport.LoadInputFile(sFile), gchlHandler.GetMessageHistory())
            ' Nothing is passed for the grid, so the table is processed without one.
            Assert.True(typImport.ProcessImportedTable(Nothing), gchlHandler.GetMessageHistory())
            ' Every template field has a matching column in the file, so the check must pass.
            Assert.True(typImport.CheckTemplate(), gchlHandler.GetMessageHistory())
            ' The user removes the mapping of the first row's unit "ctn" (to CARTON).
            Assert.True(CBool(typImport.RemoveColumnValueMapping("Unit", typImport.ImportedTable.Rows(0), True)), gchlHandler.GetMessageHistory())
        End Using
        ' The mapping row is gone from the database, so the mapping is removed entirely, not only
        ' from the first row's cell.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM [Param] WHERE [Param] = 'IMPORT_MAP_UOM'")))
    End Sub

    ''' <summary>
    ''' A creditor invoice with two distribution lines printed to PDF must give two pages.
    ''' </summary>
    <Fact>
    Public Sub RecipientCreatedInvoice_IsPrintedToAPdfOfAPageAnInvoiceLine()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('C7', 'Linehaul Partners')"))
            ' .Identity inside the Hashtable is the creditor just inserted, because the parameters
            ' are built before this insert runs.
            Assert.True(.ExecSQL("INSERT INTO [FMS_CreditorInvoice] ([CreditorID], [InvoiceNo], [InvoiceDate]) VALUES (@Creditor, 'RCTI-7', '2026-03-31')", New Hashtable From {{"@Creditor", .Identity}}))
            Dim lInvoiceID As Long = .Identity
            For Each sLine As String In {"Linehaul March", "Fuel levy"}
                ' Two lines of 100 each; the page count below is expected to follow the number of
                ' lines.
                Assert.True(.ExecSQL("INSERT INTO [FMS_CreditorInvoiceDist] ([CreditorInvoiceID], [Description], [Amount]) VALUES (@Invoice, @Line, 100)", New Hashtable From {{"@Invoice", lInvoiceID}, {"@Line", sLine}}))
            Next
            Dim sFile As String = Path.Combine(NewFolder("Print"), "RCTI-7.pdf")

            ' The handler's messages explain a failed print.
            Assert.True(DBStructure.clsCreditorInvoice.PrintInvoiceToPDF(lInvoiceID, sFile, gtypConnection), gchlHandler.GetMessageHistory())
            ' Import mode only reads the file; a count of 2 is one page per invoice line.
            Assert.Equal(2, PdfSharp.Pdf.IO.PdfReader.Open(sFile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount)
        End With
    End Sub

    ''' <summary>
    ''' Prints the remittance form to PDF, then again with a second form chained as its next form.
    ''' </summary>
    <Fact>
    Public Sub RemittanceForm_IsPrintedToAPdfHoldingItsRows()
        With gtypConnection.dbcConnector
            ' The data wizard's view over the invoice lines, then the form screens' rows for the remittance form.
            Assert.True(.ExecSQL("CREATE VIEW [_ivRemittanceLines] AS SELECT [ID], [Description], [Amount] FROM [FMS_CreditorInvoiceDist]"))
            For Each sLine As String In {"Linehaul March", "Fuel levy"}
                ' CreditorInvoiceID 1 is written as given; the view above selects every line,
                ' whatever its invoice.
                Assert.True(.ExecSQL("INSERT INTO [FMS_CreditorInvoiceDist] ([CreditorInvoiceID], [Description], [Amount]) VALUES (1, @Line, 250)", New Hashtable From {{"@Line", sLine}}))
            Next
        End With
        ' The data source name "RemittanceLines" and the layout are stored with the form's rows;
        ' the layout's detail band prints each row's [Description].
        AddPdfForm(enumLANTAVIAFormsReportItem.Fin_CreditorPayment_Remittance, "REMITTANCE", "Remittance", "RemittanceLines",
                   "<XtraReport><SqlDataSource Name=""Remittance""><Query Name=""Lines""/></SqlDataSource><PageHeaderBand><XRLabel Text=""Remittance advice""/></PageHeaderBand><DetailBand><XRLabel Text=""[Description]""/></DetailBand></XtraReport>")
        Dim sFile As String = Path.Combine(NewFolder("Forms"), "Remittance.pdf")

        ' The report item picks the form through the FormsReportFormat row that AddPdfForm writes.
        Using typForms As New DBStructure.clsLANTAVIAForms(gtypConnection, enumLANTAVIAFormsReportItem.Fin_CreditorPayment_Remittance)
            typForms.ReportFilename = sFile
            Assert.True(typForms.Print(), gchlHandler.GetMessageHistory())
        End Using
        ' Reading the PDF as text works for these checks only while the label strings appear as
        ' plain literal strings in the file.
        Dim sPdf As String = File.ReadAllText(sFile)
        ' PDF writes literal strings in parentheses, so the page header's text is looked for as
        ' "(Remittance advice)".
        Assert.Contains("(Remittance advice)", sPdf)
        Assert.Contains("Linehaul March", sPdf)
        Assert.Contains("Fuel levy", sPdf)

        ' A second form over the same rows, set as the form's next form: its pages follow in the PDF.
        With gtypConnection.dbcConnector
            Dim sNextLayout As String = "<XtraReport><SqlDataSource Name=""Remittance""><Query Name=""Lines""/></SqlDataSource><PageHeaderBand><XRLabel Text=""Payment details""/></PageHeaderBand><DetailBand><XRLabel Text=""[Description]""/></DetailBand></XtraReport>"
            ' Copies the first form's data source type, name and report item, so the second form
            ' reads the same rows with a different header.
            Assert.True(.ExecSQL("INSERT INTO [MELNEREX_Form] ([Name], [Code], [ReportLayout], [DataSourceTypeID], [DataSourceName], [ReportItemID]) SELECT 'Payment details', 'DETAILS', @Layout, [DataSourceTypeID], [DataSourceName], [ReportItemID] FROM [MELNEREX_Form] WHERE [Code] = 'REMITTANCE'",
                                 New Hashtable From {{"@Layout", Text.Encoding.UTF8.GetBytes(sNextLayout)}}))
            ' Chains the forms: printing REMITTANCE must go on to DETAILS.
            Assert.True(.ExecSQL("UPDATE [MELNEREX_Form] SET [NextFormID] = (SELECT [ID] FROM [MELNEREX_Form] WHERE [Code] = 'DETAILS') WHERE [Code] = 'REMITTANCE'"))
        End With
        ' NewFolder deletes the folder again, so the file read next can only come from the second
        ' print.
        sFile = Path.Combine(NewFolder("Forms"), "Remittance.pdf")
        Using typForms As New DBStructure.clsLANTAVIAForms(gtypConnection, enumLANTAVIAFormsReportItem.Fin_CreditorPayment_Remittance)
            typForms.ReportFilename = sFile
            Assert.True(typForms.Print(), gchlHandler.GetMessageHistory())
        End Using
        sPdf = File.ReadAllText(sFile)
        Assert.Contains("(Remittance advice)", sPdf)
        ' Both headers in one file: the next form's pages are added to the same PDF.
        Assert.Contains("(Payment details)", sPdf)
    End Sub

    ''' <summary>
    ''' The POD e-mail's attachments skip photo rows whose files are no longer on disk.
    ''' </summary>
    <Fact>
    Public Sub PodEmail_AttachesTheConsignmentsPhotosThatAreStillOnDisk()
        Dim sPhotos As String = NewFolder("Photos")
        File.WriteAllBytes(Path.Combine(sPhotos, "kept.jpg"), {1, 2, 3})
        ' The preference that makes POD e-mails carry photos is set to the seeded "Yes" row.
        Insert("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) VALUES ('EMAIL_PHOTOS_WITH_POD', @Yes)", New Hashtable From {{"@Yes", CLng(Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes'"))}})
        Dim lConsignmentID As Long = Insert("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID]) VALUES ('CN1', @Debtor)", New Hashtable From {{"@Debtor", _lDebtorID}})
        ' The first photo's file has since been removed from the disk.
        For Each sPhoto As String In {"gone.jpg", "kept.jpg"}
            ' Rows store the photo's full path; gone.jpg is never written, so only its row exists.
            Insert("INSERT INTO [TMS_ConsignmentPhotos] ([ConsignmentID], [FileName]) VALUES (@Consignment, @File)", New Hashtable From {{"@Consignment", lConsignmentID}, {"@File", Path.Combine(sPhotos, sPhoto)}})
        Next

        ' The folder is passed with a trailing separator; the e-mail line only carries the
        ' consignment as RefID.
        Dim lstAttachments As List(Of Net.Mail.Attachment) = DBStructure.clsEmail_ConsignmentPOD.GetMailAttachment(NewFolder("PodEmail") & Path.DirectorySeparatorChar, New LANTAVIA.Entities.cls_EmailLogLines With {.RefID = lConsignmentID}, gtypConnection)
        ' Only the photo that still exists is attached, under its own file name.
        Assert.Equal({"kept.jpg"}, lstAttachments.Select(Function(a) a.Name))
        ' Disposing the attachments releases their handles on the photo files.
        lstAttachments.ForEach(Sub(a) a.Dispose())
    End Sub

    <Fact>
    Public Sub RemittanceEmail_WhoseFormCannotBePrinted_GetsNoEmptyAttachment()
        ' No remittance form is set up, so the payment's advice cannot be printed.
        Dim lstAttachments As List(Of Net.Mail.Attachment) = DBStructure.clsEmail_RemittanceAdvice.GetMailAttachment(New LANTAVIA.Entities.cls_EmailLogLines With {.RefID = 1, .TextField3 = "Remittance.pdf"}, gtypConnection)
        ' Without a printable form the list is empty; no zero-length attachment named
        ' Remittance.pdf is added.
        Assert.Empty(lstAttachments)
    End Sub

    ''' <summary>
    ''' A queued quote line gets its quote printed to PDF and attached under the line's file name.
    ''' </summary>
    <Fact>
    Public Sub QuoteEmail_IsSentWithItsQuoteAsAPdf()
        Dim lQuoteID As Long
        With gtypConnection.dbcConnector
            ' The data wizard's view, and the form screens' rows for the quotation form, to a PDF file.
            Assert.True(.ExecSQL("CREATE VIEW [_ivQuote] AS SELECT [ID], [OrderNo] FROM [SalesOrder]"))
            ' The quote's number Q100 is what the detail band prints and the file check looks for.
            Assert.True(.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo]) VALUES ('Q100')"))
            lQuoteID = .Identity
        End With
        ' The layout's detail band prints [OrderNo] for each row of the view.
        AddPdfForm(enumLANTAVIAFormsReportItem.Quotation, "QUOTE", "Quote", "Quote",
                   "<XtraReport><SqlDataSource Name=""Quote""><Query Name=""Lines""/></SqlDataSource><DetailBand><XRLabel Text=""[OrderNo]""/></DetailBand></XtraReport>")
        ' The trailing separator lets the path below be built by plain concatenation.
        Dim sFolder As String = NewFolder("Quote") & Path.DirectorySeparatorChar

        ' The mail pass asks the quote's sender for the attachment of a queued quote line.
        Dim lstAttachments As List(Of Net.Mail.Attachment) = DBStructure.clsEmail_SalesOrderQuote.GetMailAttachment(sFolder, New LANTAVIA.Entities.cls_EmailLogLines With {.RefID = lQuoteID, .TextField3 = "Quote_Q100.pdf"}, gtypConnection)
        ' Exactly one attachment, named after the line's TextField3.
        Assert.Equal(1, lstAttachments.Count)
        Assert.Equal("Quote_Q100.pdf", lstAttachments(0).Name)
        lstAttachments.ForEach(Sub(a) a.Dispose())
        ' The PDF is also left in the folder, and its text holds the quote's number.
        Assert.Contains("Q100", File.ReadAllText(sFolder & "Quote_Q100.pdf"))
    End Sub

    ''' <summary>
    ''' The POD e-mail and the consignment's own e-mail of POD type both take the template's BCC.
    ''' </summary>
    <Fact>
    Public Sub PodEmail_CarriesTheBlindCopiesOfItsTemplate()
        Dim lConsignmentID As Long = Insert("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID]) VALUES ('CN1', @Debtor)", New Hashtable From {{"@Debtor", _lDebtorID}})
        ' Makes the accounts address the debtor's default one.
        Insert("UPDATE [Email] SET [IsDefault] = 1 WHERE [EmailAddress] = 'accounts@harbour.example'")
        ' One active POD template carrying the archive BCC, from AddMailTemplate.
        AddMailTemplate(EnumEmailAndExportType.ConsignmentPOD, "Delivered", "POD.pdf")

        Assert.True(DBStructure.clsEmail_ConsignmentPOD.CreateEmail(New LANTAVIA.Entities.cls_EmailLogLines With {.RefID = lConsignmentID}, gtypConnection), gchlHandler.GetMessageHistory())
        ' The consignment's own e-mail of the POD type, from the same template.
        Assert.True(DBStructure.clsEmail_Consignment.CreateEmail(New LANTAVIA.Entities.cls_EmailLogLines With {.RefID = lConsignmentID, .NumField1 = EnumConsignmentEmailType.POD}, gtypConnection), gchlHandler.GetMessageHistory())
        ' Two lines, one per call, each with the template's BCC, in insert order.
        Assert.Equal({"archive@example.com", "archive@example.com"}, ReadLines("SELECT [BCC] FROM [EmailLogLines] ORDER BY [ID]"))
    End Sub

    ''' <summary>
    ''' The audit-log e-mail fills its reference number into the subject and file name and keeps the
    ''' template's BCC.
    ''' </summary>
    <Fact>
    Public Sub AuditLogEmail_FillsItsReferenceNumberIntoTheSubjectAndFileName_AndCarriesTheBlindCopies()
        ' A manifest queue entry (7) scanned at a depot that has an address to mail.
        Dim lDepotID As Long = Insert("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES ('D01', 'North')")
        ' The depot's address, stored with the DEPOT reference type, gives the e-mail a receiver.
        Insert("INSERT INTO [Email] ([EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress]) VALUES (0, @Depot, @Type, 'north@depot.example')", New Hashtable From {{"@Depot", lDepotID}, {"@Type", CInt(ReferenceType.DEPOT)}})
        ' Links manifest queue entry 7 to the depot. RefID 7 on the e-mail line finds this scan
        ' row and, through it, the depot's code.
        Insert("INSERT INTO [BarcodeScanLog] ([ManifestQueueID], [DepotID]) VALUES (7, @Depot)", New Hashtable From {{"@Depot", lDepotID}})
        ' <<REFNO>> comes from the line's RefNo and <<DEPOTCODE>> from the depot, so the subject
        ' should read "Audit log 7 of D01".
        AddMailTemplate(EnumEmailAndExportType.eConsignmentAuditLog_NonUse, "Audit log <<REFNO>> of <<DEPOTCODE>>", "AuditLog_<<REFNO>>.pdf")

        Assert.True(DBStructure.clsEmail_ConsignmentAuditLog.CreateEmail(New LANTAVIA.Entities.cls_EmailLogLines With {.RefID = 7, .RefNo = "7"}, gtypConnection), gchlHandler.GetMessageHistory())
        ' One line: the filled subject, the filled file name kept in TextField3, and the archive
        ' BCC.
        Assert.Equal({"Audit log 7 of D01|AuditLog_7.pdf|archive@example.com"}, ReadLines("SELECT [Subject], [TextField3], [BCC] FROM [EmailLogLines]"))
    End Sub

    ''' <summary>The mailing type's list row and its active e-mail template, with a blind copy to the archive.</summary>
    Private Shared Sub AddMailTemplate(ByVal eType As EnumEmailAndExportType, ByVal sSubject As String, ByVal sFilename As String)
        ' The mailing-type row: Code is the enum's name and NumField1 its integer value; the
        ' template below links to this row's ID.
        Dim lTypeID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EXPORT_MAILING_TYPE', @Code, @Code, @Type)", New Hashtable From {{"@Code", eType.ToString}, {"@Type", CInt(eType)}})
        ' One active template with sender, BCC, subject and file name; the body is stored as UTF-8
        ' bytes.
        Insert("INSERT INTO [EmailDocumentTemplate] ([TemplateForID], [TemplateName], [Active], [Sender], [BCC], [Subject], [Filename], [TemplateContent_HTML]) VALUES (@Type, @Code, 1, 'office@example.com', 'archive@example.com', @Subject, @File, @Body)",
               New Hashtable From {{"@Type", lTypeID}, {"@Code", eType.ToString}, {"@Subject", sSubject}, {"@File", sFilename}, {"@Body", Text.Encoding.UTF8.GetBytes("<p>Attached</p>")}})
    End Sub

    ''' <summary>
    ''' The form screens' rows for a report item: the item, its form (a table data source over the
    ''' data wizard's view, in the report stand-in's layout) and its format, to a PDF file.
    ''' </summary>
    Private Sub AddPdfForm(eItem As enumLANTAVIAFormsReportItem, sCode As String, sName As String, sDataSourceName As String, sLayout As String)
        ' Writes the report item, its form and its format in that order, each insert taking the
        ' identity of the one before.
        With gtypConnection.dbcConnector
            ' The report item's enum value goes into NumField1 of a LANTAVIA_FORMS_REPORT_ITEM
            ' row.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_ITEM', @Code, @Item)", New Hashtable From {{"@Code", sCode}, {"@Item", CInt(eItem)}}))
            ' Read at once, before the form insert changes Identity.
            Dim lItemID As Long = .Identity
            ' The layout is stored as UTF-8 bytes. The data source type is the seeded
            ' MELNEREX_INPUT_DATASOURCE_TYPE row with NumField1 12.
            Assert.True(.ExecSQL("INSERT INTO [MELNEREX_Form] ([Name], [Code], [ReportLayout], [DataSourceTypeID], [DataSourceName], [ReportItemID]) VALUES (@Name, @Code, @Layout, @SourceType, @DataSource, @Item)",
                                 New Hashtable From {{"@Name", sName}, {"@Code", sCode}, {"@Layout", Text.Encoding.UTF8.GetBytes(sLayout)}, {"@DataSource", sDataSourceName},
                                                     {"@SourceType", Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'MELNEREX_INPUT_DATASOURCE_TYPE' AND [NumField1] = 12")}, {"@Item", lItemID}}))
            ' The form's ID, which the format row refers to.
            Dim lFormID As Long = .Identity
            ' Binds the item to the form, with the seeded format row (NumField1 11) and
            ' destination row (NumField1 4); the three rows are looked up by those values.
            Assert.True(.ExecSQL("INSERT INTO [FormsReportFormat] ([ReportItemID], [UseReportFormatID], [MELNEREXFormID], [DefaultOutputTypeID]) VALUES (@Item, @Format, @Form, @Output)",
                                 New Hashtable From {{"@Item", lItemID}, {"@Format", Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'LANTAVIA_FORMS_REPORT_FORMAT' AND [NumField1] = 11")}, {"@Form", lFormID},
                                                     {"@Output", Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'LANTAVIA_FORMS_REPORT_DESTINATION' AND [NumField1] = 4")}}))
        End With
    End Sub

End Class
