Imports Client
Imports LANTAVIA.Enums

''' <summary>
''' The client's start as Mod_Start runs it (Server.dat, database, handler, security), the login,
''' and the menu's application object. Each test starts on a new stand-in database, ClientTest.
''' </summary>
Public Class ClientTests

    Private ReadOnly _sFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        Environment.CurrentDirectory = _sFolder
        File.Delete(Path.Combine(_sFolder, "ClientTest.sqlite"))
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "ClientTest"})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
    End Sub

    <Fact>
    Public Sub Start_LogsInSeedUser_RefusesWrongPassword_OpensScreensInTheirMode()
        Assert.False(gsecSecurity.Login("admin", "wrong", False))
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Dim frmList As BrataTec.frmUserListBox = frmMain.GetMenuForm("mnuUserListbox", False)
            Assert.Equal(enumFormOpeningMode.LISTBOX, frmList.Mode)
            Assert.Equal("frmUserListbox", frmList.Name)
            Dim frmGroup As BrataTec.frmFunctionGroup = frmMain.GetMenuForm("mnuwebfunctiongroup_edit", False)
            Assert.True(frmGroup.IsWebGroup)
            Assert.Equal("frmWebFunctionGroup_Edit", frmGroup.Name)
            Assert.IsType(Of DBStructure.frmPricing_Listing)(frmMain.GetForm("mnupricing_listing"))
            Assert.Null(frmMain.GetForm("mnuIMS_Product_Listbox"))
        End Using
    End Sub

    <Fact>
    Public Sub Menu_OpensOnlyWhatTheUsersFunctionGroupsAllow()
        Dim sHash As String = "clerk" & ChrW(&HFD) & "pw"
        Assert.True(New CommonLibrary.Encryption("CommonLibrary.Encryption").HashText(sHash))
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [Active], [PasswordHash], [RestrictWarehouses]) VALUES (@Username, 1, @Hash, 0)",
                                 New Hashtable From {{"@Username", "clerk"}, {"@Hash", sHash}}))
            Assert.True(.ExecSQL("INSERT INTO [UserGroup] ([Code]) VALUES ('CLERKS')"))
            Assert.True(.ExecSQL("INSERT INTO [FunctionGroup] ([Code]) VALUES ('USERS')"))
            Assert.True(.ExecSQL("INSERT INTO [Function] ([Code]) VALUES ('mnuUserListing')"))
            Assert.True(.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) SELECT U.[ID], G.[ID] FROM [User] AS U, [UserGroup] AS G WHERE U.[Username] = 'clerk'"))
            Assert.True(.ExecSQL("INSERT INTO [UserGroup_FunctionGroup] ([UserGroupID], [FunctionGroupID]) SELECT G.[ID], F.[ID] FROM [UserGroup] AS G, [FunctionGroup] AS F"))
            Assert.True(.ExecSQL("INSERT INTO [Function_FunctionGroup] ([FunctionID], [FunctionGroupID]) SELECT F.[ID], G.[ID] FROM [Function] AS F, [FunctionGroup] AS G"))
        End With
        Assert.True(gsecSecurity.Login("clerk", "pw", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Assert.IsType(Of BrataTec.frmUserListBox)(frmMain.GetMenuForm("mnuuserlisting", False))
            Assert.Null(frmMain.GetMenuForm("mnuedituser", False))
        End Using
    End Sub

    <Fact>
    Public Sub LogViewer_ListsTheLogsEntries_AndFiltersThemByDate()
        Dim prcLog As New LogSystem.Processor
        prcLog.WriteSystemLog(LogSystem.eLogType.WarningLog, "ClientTests", "first entry")
        prcLog.WriteSystemLog(LogSystem.eLogType.InformationLog, "ClientTests", "second entry")
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Dim frmLog As Form = frmMain.GetMenuForm("mnulogviewer", True)
            Dim lvwListing As ListView = frmLog.Controls.Find("lvwListing", True).Single
            Dim lstShown = Function() lvwListing.Items.Cast(Of ListViewItem).SelectMany(Function(itm) itm.SubItems.Cast(Of ListViewItem.ListViewSubItem)).Select(Function(sub_) sub_.Text).ToList
            Assert.Contains("first entry", lstShown())
            Assert.Contains("second entry", lstShown())
            ' The designer hides the date range; shown, it filters: from tomorrow on, today's entries are left out.
            Dim dtpFrom As DateTimePicker = frmLog.Controls.Find("dtpFrom", True).Single
            dtpFrom.Visible = True
            dtpFrom.Value = Today.AddDays(1)
            Assert.DoesNotContain("second entry", lstShown())
            frmLog.Close()
        End Using
    End Sub

End Class
