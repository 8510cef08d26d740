' The tests log in through gsecSecurity, create frmMenu and make it the handler's
' ApplicationObject before opening any screen through GetMenuForm, GetForm or OpenScreen. Controls
' of the opened screens are then found by name and checked. Users, groups and rows are added with
' plain SQL through gtypConnection before the step that needs them. Message checks call
' gchlHandler.GetMessageHistory once before the action and compare the text from the call after
' it. Windows opened modally are answered from WhenShown handlers or an Application.Idle handler
' registered before the action that shows them.
Imports Client
Imports LANTAVIA.Enums

''' <summary>
''' The client's start as Mod_Start runs it (Server.dat, database, handler, security, Log.dat), the
''' login, and the menu with screens its lines open (the log viewer, a browse list, the text dialog).
''' Each test starts on a new stand-in database, ClientTest.
''' </summary>
Public Class ClientTests

    Private ReadOnly _sFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        StartWithNewDatabase("ClientTest", ".sqlite")
    End Sub

    <Fact>
    Public Sub Start_LogsInSeedUser_RefusesWrongPassword_OpensScreensInTheirMode()
        ' The wrong password is tried first, so a refusal cannot come from an earlier session of
        ' this test.
        Assert.False(gsecSecurity.Login("admin", "wrong", False))
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Using disposes the menu and the screens it owns at the end, and ApplicationObject is set
        ' before any screen is opened from it.
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            ' The expected Name differs in case from the type frmUserListBox, so the check is on
            ' the name the opened form carries.
            Dim frmList As BrataTec.frmUserListBox = frmMain.GetMenuForm("mnuUserListbox", False)
            Assert.Equal(enumFormOpeningMode.LISTBOX, frmList.Mode)
            Assert.Equal("frmUserListbox", frmList.Name)
            Dim frmGroup As BrataTec.frmFunctionGroup = frmMain.GetMenuForm("mnuwebfunctiongroup_edit", False)
            Assert.True(frmGroup.IsWebGroup)
            Assert.Equal("frmWebFunctionGroup_Edit", frmGroup.Name)
            ' GetForm maps a menu key to a new form, and an unknown key gives Nothing rather than
            ' an error.
            Assert.IsType(Of DBStructure.frmPricing_Listing)(frmMain.GetForm("mnupricing_listing"))
            Assert.Null(frmMain.GetForm("mnuUnknown_Listbox"))
        End Using
    End Sub

    <Fact>
    Public Sub Menu_OpensOnlyWhatTheUsersFunctionGroupsAllow()
        ' Active is 1, so only the group rows below limit what this user may open.
        AddUser("clerk", "pw", 1)
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [UserGroup] ([Code]) VALUES ('CLERKS')"))
            Assert.True(.ExecSQL("INSERT INTO [FunctionGroup] ([Code]) VALUES ('USERS')"))
            Assert.True(.ExecSQL("INSERT INTO [Function] ([Code]) VALUES ('mnuUserListing')"))
            Assert.True(.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) SELECT U.[ID], G.[ID] FROM [User] AS U, [UserGroup] AS G WHERE U.[Username] = 'clerk'"))
            ' These two cross joins link every user group to every function group and every
            ' function to every function group. With one row in each table, the clerk ends up
            ' allowed only mnuUserListing.
            Assert.True(.ExecSQL("INSERT INTO [UserGroup_FunctionGroup] ([UserGroupID], [FunctionGroupID]) SELECT G.[ID], F.[ID] FROM [UserGroup] AS G, [FunctionGroup] AS F"))
            Assert.True(.ExecSQL("INSERT INTO [Function_FunctionGroup] ([FunctionID], [FunctionGroupID]) SELECT F.[ID], G.[ID] FROM [Function] AS F, [FunctionGroup] AS G"))
        End With
        Assert.True(gsecSecurity.Login("clerk", "pw", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            ' The key is given in lower case, and it still matches the stored mnuUserListing.
            Assert.IsType(Of BrataTec.frmUserListBox)(frmMain.GetMenuForm("mnuuserlisting", False))
            ' The edit-user line is in no function group, so the clerk gets Nothing for it.
            Assert.Null(frmMain.GetMenuForm("mnuedituser", False))
        End Using
    End Sub

    <Fact>
    Public Sub LogViewer_ListsTheLogsEntries_AndFiltersThemByDate()
        ' The entries are written before the viewer opens, so its first listing already holds
        ' them.
        Dim prcLog As New LogSystem.Processor
        prcLog.WriteSystemLog(LogSystem.eLogType.WarningLog, "ClientTests", "first entry")
        prcLog.WriteSystemLog(LogSystem.eLogType.InformationLog, "ClientTests", "second entry")
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Dim frmLog As Form = frmMain.GetMenuForm("mnulogviewer", True)
            Dim lvwListing As ListView = frmLog.Controls.Find("lvwListing", True).Single
            ' The lambda reads every sub-item's text again on each call, so it shows the listing
            ' as it is after the filter changes.
            Dim lstShown = Function() lvwListing.Items.Cast(Of ListViewItem).SelectMany(Function(itm) itm.SubItems.Cast(Of ListViewItem.ListViewSubItem)).Select(Function(sub_) sub_.Text).ToList
            Assert.Contains("first entry", lstShown())
            Assert.Contains("second entry", lstShown())
            ' The viewer opens on today's range, shown; from tomorrow on, today's entries are left out.
            Dim dtpFrom As DateTimePicker = frmLog.Controls.Find("dtpFrom", True).Single
            Assert.True(dtpFrom.Visible)
            ' Setting Value alone refilters the list; no button is clicked before it is read
            ' again.
            dtpFrom.Value = Today.AddDays(1)
            Assert.DoesNotContain("second entry", lstShown())
            frmLog.Close()
        End Using
    End Sub

    ''' <summary>A user as the user screen stores one: its password hashed with the username.</summary>
    Private Shared Sub AddUser(ByVal sUsername As String, ByVal sPassword As String, ByVal iActive As Integer)
        ' The username, a fixed character and the password are joined, and HashText then replaces
        ' sHash with its hash, which is what gets stored.
        Dim sHash As String = sUsername & ChrW(&HFD) & sPassword
        Assert.True(New CommonLibrary.Encryption("CommonLibrary.Encryption").HashText(sHash))
        ' Parameters carry the values, and an iActive of 0 gives the inactive user that the login
        ' test needs.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Active], [PasswordHash], [RestrictWarehouses]) VALUES (@Username, @Active, @Hash, 0)",
                                                        New Hashtable From {{"@Username", sUsername}, {"@Active", iActive}, {"@Hash", sHash}}))
    End Sub

    <Fact>
    Public Sub Browse_ListsTheNamesTableRows_AndFillsTheBoxWithTheChosenOne()
        ' On a new database these two debtors get IDs 1 and 2 in the order given.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST01', 'Harbour Foods'), ('CUST02', 'Northside Traders')"))
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Dim frmPromotion As Form = frmMain.GetMenuForm("mnupromotionprice", True)
            Dim txtCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced = frmPromotion.Controls.Find("txtCustomer", True).Single
            Dim lstShown As New List(Of String)
            ' The handler is registered before LookupCode opens the list. It records each row as
            ' its visible cells joined by spaces, such as "CUST01" followed by its name, then
            ' picks row index 1 and confirms with OK.
            WhenShown(Of frmBrowseListing)(Sub(frmListing)
                                               Dim dgvRows As DataGridView = frmListing.Controls.Find("grdListing", True).Single.Controls.OfType(Of DataGridView).Single
                                               lstShown.AddRange(dgvRows.Rows.Cast(Of DataGridViewRow).Select(Function(dgr) dgr.Cells.Cast(Of DataGridViewCell).Where(Function(dgc) dgc.Visible).Select(Function(dgc) dgc.FormattedValue.ToString).Aggregate(Function(a, b) a & " " & b)))
                                               dgvRows.CurrentCell = dgvRows.Rows(1).Cells.Cast(Of DataGridViewCell).First(Function(dgc) dgc.Visible)
                                               CType(frmListing.Controls.Find("btnOK", True).Single, Button).PerformClick()
                                           End Sub)
            txtCustomer.LookupCode(True)
            Assert.Equal({"CUST01 Harbour Foods", "CUST02 Northside Traders"}, lstShown)
            Assert.Equal("CUST02", txtCustomer.Text)
            ' The chosen second debtor's ID, 2, is written to the box along with its number.
            Assert.Equal(2L, txtCustomer.ID)
            frmPromotion.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Login_RefusesAnInactiveUser()
        AddUser("leaver", "pw", 0)
        Dim iShown As Integer = 0
        ' Each showing of the login is answered once: the inactive user's name and password, then Cancel.
        Dim hndIdle As EventHandler = Sub()
                                          Dim frmShown As frmLogin = Application.OpenForms.OfType(Of frmLogin).FirstOrDefault(Function(frm) frm.Visible)
                                          ' Idle fires many times while the dialog is open, so Tag
                                          ' marks a showing already answered. BeginInvoke clears
                                          ' the mark and sets DialogResult after this handler
                                          ' returns, which closes the modal login.
                                          If frmShown Is Nothing OrElse frmShown.Tag IsNot Nothing Then Exit Sub
                                          iShown += 1
                                          frmShown.Tag = iShown
                                          frmShown.txtUsername.Text = "leaver"
                                          frmShown.txtPassword.Text = "pw"
                                          frmShown.BeginInvoke(Sub()
                                                                   frmShown.Tag = Nothing
                                                                   ' The first showing is OK with the inactive user's
                                                                   ' details, and the login shown after the refusal is
                                                                   ' cancelled, so Login returns False.
                                                                   frmShown.DialogResult = If(iShown = 1, DialogResult.OK, DialogResult.Cancel)
                                                               End Sub)
                                      End Sub
        ' Login shows its dialog modally and blocks this thread, so only an Idle handler can
        ' answer it. Finally removes the handler so later tests are not answered by it.
        AddHandler Application.Idle, hndIdle
        Try
            gchlHandler.GetMessageHistory()
            Assert.False(Mod_Start.Login())
        Finally
            RemoveHandler Application.Idle, hndIdle
        End Try
        ' Exactly two showings: the refused attempt and the one that was cancelled.
        Assert.Equal(2, iShown)
        Assert.Contains("not active", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub Start_CreatesLogDat_SoTheHandlerLogsErrors()
        ' The log database is closed first so that Log.dat can be deleted.
        LogSystem.clsGlobal.gdbcConnector.CloseDatabase()
        File.Delete(Path.Combine(_sFolder, "Log.dat"))
        Assert.True(Mod_Start.Initialise())
        ' Set after Initialise, so the error reported below opens no window.
        gchlHandler.SuppressMessages = True
        Assert.True(File.Exists(Path.Combine(_sFolder, "Log.dat")))
        gchlHandler.Err_Handler("ClientTests", New Exception("a logged error"))
        Dim dtsLog As DataSet = LogSystem.clsGlobal.gdbcConnector.GetDataSet("SELECT [Description] FROM [SystemLog]")
        ' The error reaches the SystemLog table of the recreated Log.dat.
        Assert.Contains(dtsLog.Tables(0).Rows.Cast(Of DataRow), Function(drw) drw("Description").ToString.Contains("a logged error"))
    End Sub

    <Fact>
    Public Sub TextSelection_RefusesAnEmptyText_WithTheMessagesText()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Dim frmText As DBStructure.frmTextSelection = frmMain.GetMenuForm("mnutextselection", True)
            Dim btnSave As Button = frmText.Controls.Find("btnSave", True).Single
            gchlHandler.GetMessageHistory()
            ' Saving with the text box empty must fail and keep the form open.
            btnSave.PerformClick()
            Assert.False(frmText.Successful)
            Assert.True(frmText.Visible)
            Dim sShown As String = gchlHandler.GetMessageHistory()
            Assert.DoesNotContain("stdEmptyInvalid", sShown)
            ' The message must hold the form's SelectionText, not the key stdEmptyInvalid.
            Assert.Contains(frmText.SelectionText, sShown)
            frmText.Controls.Find("txtText", True).Single.Text = "Damaged"
            btnSave.PerformClick()
            Assert.True(frmText.Successful)
            Assert.Equal("Damaged", frmText.EnteredText)
        End Using
    End Sub

    <Fact>
    Public Sub Menu_ChangePasswordIsDisposedOnceClosed_AndNoLineOpensABareDialog()
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            ' The menu is shown before its single list box is read.
            frmMain.Show()
            Dim lstScreens As ListBox = frmMain.Controls.OfType(Of ListBox).Single
            Dim lstLines As List(Of String) = lstScreens.Items.Cast(Of Object).Select(Function(oItem) lstScreens.GetItemText(oItem)).ToList
            ' None of these dialogs may be offered as a screen line of their own.
            Assert.DoesNotContain("Question Box", lstLines)
            Assert.DoesNotContain("Get Value", lstLines)
            Assert.DoesNotContain("Function - Entry", lstLines)
            Dim frmPassword As Form = Nothing
            ' The handler keeps the change-password form and closes it, so OpenScreen returns and
            ' the form's disposal can be checked.
            WhenShown(Of BrataTec.frmChangePassword)(Sub(frmShown)
                                                          frmPassword = frmShown
                                                          frmShown.Close()
                                                      End Sub)
            ' The line is chosen by its shown text, not by a fixed index.
            lstScreens.SelectedIndex = lstLines.IndexOf("Change Password")
            frmMain.OpenScreen()
            Assert.True(frmPassword.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub Messages_ShowTheirTexts_NotTheirKeys()
        ' Without its TAX rows (the seed's taken out) the default tax class reports that its code is not set up.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("DELETE FROM [Param] WHERE [Param] IN ('TAX', 'BAS_DEFAULT_TAX')"))
        gchlHandler.GetMessageHistory()
        DBStructure.clsTax.GetDefaultTaxClass(gtypConnection)
        Dim sShown As String = gchlHandler.GetMessageHistory()
        Assert.Contains("is not set up", sShown)
        ' The shown text must be the message's text, not its key clsTax_1.
        Assert.DoesNotContain("clsTax_1", sShown)
    End Sub

End Class
