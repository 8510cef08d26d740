' Drives the client's security screens through their controls, as a user would, on a database that
' each test starts new: the constructor deletes the database file, writes the ini file that points
' the client at it and calls Restart, which starts the client and logs in as admin. Each test
' seeds rows with ExecSQL, opens screens with Open, OpenUser or EditFromListing, reaches controls
' by name with Ctl, and answers modal dialogs through WithDialog. Results are read back from
' trees, grids, the database or gchlHandler's message history. Messages are suppressed, so any
' message that would have shown lands in that history, and each read also empties it, which is why
' it is read once between steps. Dispose closes the screens and then the database.
Imports Client

''' <summary>
''' The security screens as a user works them: the client's start (Mod_Start) on a new stand-in
''' database, admin logged in, each screen opened through the menu (frmMenu.GetMenuForm), its
''' fields filled and its buttons pressed. Messages are suppressed and read back from the handler.
''' </summary>
Public Class SecurityTests
    Implements IDisposable

    Private ReadOnly _sFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private _frmMain As frmMenu

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor and Dispose run around every
    ''' test.
    ''' </summary>
    Public Sub New()
        ' Set before anything else, so relative paths the client uses resolve to the folder whose
        ' SecurityTest.sqlite is deleted next.
        Environment.CurrentDirectory = _sFolder
        ' Deleting the last test's file means the start below works on a new database under the
        ' name written to the ini file; File.Delete does nothing when the file is absent.
        File.Delete(Path.Combine(_sFolder, "SecurityTest.sqlite"))
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "SecurityTest"})
        ' The client's start reads this server list, one database on the local address; the test
        ' stops here if writing it fails.
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Restart("admin", "admin")
    End Sub

    ''' <summary>A new start of the client on the same database, logged in as sUser.</summary>
    Private Sub Restart(ByVal sUser As String, ByVal sPassword As String)
        ' A second start first closes the screens and database of the first, as a user quitting
        ' the program would.
        If _frmMain IsNot Nothing Then Close()
        ' Initialise returns False on failure, which fails the test here rather than at a later,
        ' less clear step.
        Assert.True(Mod_Start.Initialise())
        ' A new start of the program has no preferences kept from the start before: neither the
        ' cache nor the user screens' shared reader of the group USER (which holds its connection).
        DBStructure.clsDefaultValueVar.ResetGroup(gtypConnection, "USER")
        For Each typScreen As Type In {GetType(BrataTec.frmUser), GetType(BrataTec.frmUserGroup)}
            ' Each screen keeps its reader in a private Shared field, which outlives the screen;
            ' it is cleared by reflection, so renaming or removing the field makes GetField return
            ' Nothing and this line throw.
            typScreen.GetField("_typDefaultValueVar", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        ' Set before Login, so a refused login records its message instead of showing a box, and
        ' the history then explains the failed assert.
        gchlHandler.SuppressMessages = True
        Assert.True(gsecSecurity.Login(sUser, sPassword, False), gchlHandler.GetMessageHistory())
        gchlHandler.UserName = sUser
        ' The menu form is created but never shown; screens are opened through its GetMenuForm.
        _frmMain = New frmMenu
        gchlHandler.ApplicationObject = _frmMain
    End Sub

    ''' <summary>The program's end: its screens closed, then the database.</summary>
    Private Sub Close()
        ' ToList copies the open forms first, because each disposed form leaves
        ' Application.OpenForms and changing a collection while For Each walks it throws.
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList
            frmOpen.Dispose()
        Next
        ' The menu form is never shown, so it is not among the open forms and is disposed on its
        ' own.
        _frmMain.Dispose()
        ' Closed last, after every screen that could still read from it.
        gchlHandler.DatabaseObject.CloseDatabase()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>The screen of a menu name, shown, with its messages history cleared.</summary>
    Private Function Open(ByVal sMenuName As String) As Form
        Dim frmScreen As Form = _frmMain.GetMenuForm(sMenuName, True)
        Assert.NotNull(frmScreen)
        ' Lets the screen's queued load work run before the test touches its fields.
        Application.DoEvents()
        ' Read only to empty the history of messages raised while opening, so each later assert
        ' sees just the messages of its own step.
        gchlHandler.GetMessageHistory()
        Return frmScreen
    End Function

    ''' <summary>
    ''' Searches nested containers too; Single throws when no control or more than one has the name.
    ''' The result is typed Object, so calls on it such as Text, PerformClick or Properties are
    ''' bound at run time to whatever control type is found.
    ''' </summary>
    Private Shared Function Ctl(ByVal frmScreen As Form, ByVal sName As String) As Object
        Return frmScreen.Controls.Find(sName, True).Single
    End Function

    Private Shared Function Scalar(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Object
        Dim dtsResult As DataSet = gtypConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
        ' The first column of the first row; a query with no rows throws here instead of giving
        ' Nothing.
        Return dtsResult.Tables(0).Rows(0)(0)
    End Function

    ''' <summary>frmUser in edit mode on a user, as frmUserListBox opens it.</summary>
    Private Function OpenUser(ByVal lUserID As Long) As Form
        Dim frmEdit As BrataTec.frmUser = _frmMain.GetMenuForm("mnuedituser", False)
        ' User is set before Show, so the screen has the record to load when it first shows.
        frmEdit.User = New LANTAVIA.Entities.cls_User With {.ID = lUserID}
        frmEdit.Show()
        Application.DoEvents()
        gchlHandler.GetMessageHistory()
        Return frmEdit
    End Function

    <Fact>
    Public Sub User_AddedEditedGivenWarehouseAndGroup_Deactivated_ShowsSoAfterRestart()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [UserGroup] ([Code], [Description]) VALUES ('CLERKS', 'Clerks')"))
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('MAIN', 'Main store')"))
        End With
        Dim frmUser As Form = Open("mnuadduser")
        ' In add mode the username can be typed; Properties is a member of the found control,
        ' reached by late binding.
        Assert.False(Ctl(frmUser, "txtUsername").Properties.ReadOnly)
        Ctl(frmUser, "txtUsername").Text = "jsmith"
        Ctl(frmUser, "txtPassword").Text = "pass1234"
        Ctl(frmUser, "txtConfPassword").Text = "pass1234"
        Ctl(frmUser, "txtName").Text = "Jo Smith"
        Ctl(frmUser, "txtCountry").Text = "AU"
        ' Runs the lookup on the typed code, so the country is taken up before the save.
        Ctl(frmUser, "txtCountry").LookupCode(False)
        Ctl(frmUser, "btnSave").PerformClick()
        ' An empty history means the save raised no message at all, neither an error nor a
        ' warning.
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Dim lUserID As Long = Scalar("SELECT [ID] FROM [User] WHERE [Username] = 'jsmith'")
        frmUser.Close()

        frmUser = OpenUser(lUserID)
        Assert.Equal("Jo Smith", Ctl(frmUser, "txtName").Text)
        Ctl(frmUser, "txtName").Text = "Jo Smythe"
        Ctl(frmUser, "txtDefaultWarehouse").Text = "MAIN"
        Ctl(frmUser, "txtDefaultWarehouse").LookupCode(False)
        ' As btnAdd adds the group picked in frmUserGroup_ListBox.
        Dim ndeGroup = Ctl(frmUser, "tlMemberOf").AppendNode(New Object() {"CLERKS"}, -1)
        ndeGroup.Tag = Scalar("SELECT [ID] FROM [UserGroup] WHERE [Code] = 'CLERKS'")
        Ctl(frmUser, "chkActive").Checked = False
        Ctl(frmUser, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        frmUser.Close()

        ' A new start with caches and readers reset, so the asserts below read what was saved to
        ' the database, not what a screen kept.
        Restart("admin", "admin")
        frmUser = OpenUser(lUserID)
        Assert.Equal("Jo Smythe", Ctl(frmUser, "txtName").Text)
        Assert.Equal("AU", Ctl(frmUser, "txtCountry").Text)
        Assert.Equal("MAIN", Ctl(frmUser, "txtDefaultWarehouse").Text)
        Assert.Equal("CLERKS", Ctl(frmUser, "tlMemberOf").Nodes(0).GetValue(0))
        Assert.False(Ctl(frmUser, "chkActive").Checked)
    End Sub

    ''' <summary>Runs aFill on the dialog of type T as soon as it shows, while aOpen waits for it.</summary>
    Private Shared Sub WithDialog(Of T As Form)(ByVal aOpen As Action, ByVal aFill As Action(Of T))
        ' A Windows Forms timer, whose Tick runs on the UI thread while the dialog's own message
        ' loop waits inside aOpen. Every 50 ms it looks for a visible dialog of type T; once
        ' found, it stops itself before aFill so no second Tick starts another fill. aFill must
        ' close the dialog, for instance by its save or select button, or aOpen never returns. If
        ' aOpen returns without showing one, aFill does not run.
        Dim tmrWait As New Timer With {.Interval = 50}
        AddHandler tmrWait.Tick, Sub()
                                     Dim frmDialog As T = Application.OpenForms.OfType(Of T).FirstOrDefault
                                     If frmDialog Is Nothing OrElse Not frmDialog.Visible Then Exit Sub
                                     tmrWait.Stop()
                                     aFill(frmDialog)
                                 End Sub
        tmrWait.Start()
        aOpen()
        ' Disposed once aOpen returns, dialog found or not, so no tick fires into a later step.
        tmrWait.Dispose()
    End Sub

    Private Shared Function Member(ByVal frmScreen As Form, ByVal sName As String) As Object
        ' Menu items are not controls, so Controls.Find cannot reach them; they are read instead
        ' as a non-public instance property of the screen's class. A missing property makes
        ' GetProperty return Nothing and GetValue throw.
        Return frmScreen.GetType.GetProperty(sName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frmScreen)
    End Function

    <Fact>
    Public Sub User_EmptyCode_RefusedWithTheFormsOwnMessage()
        Dim frmUser As Form = Open("mnuadduser")
        ' The username is left empty with a valid, confirmed password, so only the empty code can
        ' stop the save.
        Ctl(frmUser, "txtPassword").Text = "pass1234"
        Ctl(frmUser, "txtConfPassword").Text = "pass1234"
        Ctl(frmUser, "btnSave").PerformClick()
        Dim sMessage As String = gchlHandler.GetMLMessage("frmUser_3")
        ' Guards that the key has a text, so the next assert cannot pass by comparing the key with
        ' itself.
        Assert.NotEqual("frmUser_3", sMessage)
        ' The history puts a line break before each message, so exactly one message, the form's
        ' own, was raised.
        Assert.Equal(vbCrLf & sMessage, gchlHandler.GetMessageHistory())
        ' Only the admin who logged in is in the table: the refused save wrote nothing.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [User]")))
    End Sub

    ''' <summary>The texts a tree list shows, each node after its parent; bTicked: only the ticked ones.</summary>
    Private Shared Function TreeShown(ByVal ctlTree As Control, Optional ByVal bTicked As Boolean = False) As List(Of String)
        Dim lstShown As New List(Of String)
        ' Declared before it is assigned so the lambda can call itself for each node's children,
        ' listing nodes depth-first with each parent before its children.
        Dim acnAdd As Action(Of TreeNodeCollection) = Nothing
        acnAdd = Sub(tncNodes As TreeNodeCollection)
                     For Each tndNode As TreeNode In tncNodes
                         If tndNode.Checked OrElse Not bTicked Then lstShown.Add(tndNode.Text)
                         acnAdd(tndNode.Nodes)
                     Next
                 End Sub
        ' Reads the TreeView inside the control; Single throws unless exactly one is there.
        acnAdd(ctlTree.Controls.OfType(Of TreeView).Single.Nodes)
        Return lstShown
    End Function

    ''' <summary>The node of a tree list whose first value is sText, at any level.</summary>
    Private Shared Function TreeNodeOf(ByVal ctlTree As DevExpress.XtraTreeList.TreeList, ByVal sText As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        ' FindNode gives Nothing when no node matches; a node whose first value is Nothing makes
        ' ToString throw.
        Return ctlTree.FindNode(Function(ndeNode) ndeNode.GetValue(0).ToString = sText)
    End Function

    ''' <summary>Focuses the listed row whose code (the listing's second column) is sCode.</summary>
    Private Shared Sub PickRow(ByVal frmListing As AdvancedSearch.Listing, ByVal sCode As String)
        Dim dvwListed As DataView = frmListing.dgListing.DataSource
        ' FindIndex counts in the DataView's order and gives -1 when no row has the code.
        frmListing.dgListing.CurrentRowIndex = dvwListed.Cast(Of DataRowView).ToList.FindIndex(Function(drvRow) drvRow(1).ToString = sCode)
    End Sub

    ''' <summary>Picks sCode in the pick list of type T that the button sButton of frmScreen opens.</summary>
    Private Shared Sub AddFromPickList(Of T As AdvancedSearch.Listing)(ByVal frmScreen As Form, ByVal sButton As String, ByVal sCode As String)
        WithDialog(Of T)(Sub() Ctl(frmScreen, sButton).PerformClick(),
                         Sub(frmList)
                             PickRow(frmList, sCode)
                             ' Select takes the focused row; the pick list has to close on it for
                             ' the click that opened it to return.
                             frmList.btnSelect.PerformClick()
                         End Sub)
    End Sub

    ''' <summary>The screen that the Edit item of the listing sMenuName opens on the row sCode.</summary>
    Private Function EditFromListing(Of T As Form)(ByVal sMenuName As String, ByVal sCode As String) As T
        Dim frmListing As AdvancedSearch.Listing = Open(sMenuName)
        PickRow(frmListing, sCode)
        ' The Edit item of the grid's context menu opens the edit screen for the focused row.
        frmListing.dgListing.ContextMenuStrip.Items("mnuEdit").PerformClick()
        ' The listing is closed first, so the edit screen is the only open form of type T; Single
        ' throws if none or several are open.
        frmListing.Close()
        Application.DoEvents()
        gchlHandler.GetMessageHistory()
        Return Application.OpenForms.OfType(Of T).Single
    End Function

    <Fact>
    Public Sub UserGroup_TwoFunctionGroupsAndTwoMembers_ShownWhenReopenedAndAfterAnEdit()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [FunctionGroup] ([Code], [Description]) VALUES ('FG_STOCK', 'Stock'), ('FG_VIEW', 'Enquiries')"))
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [Name], [Active], [RestrictWarehouses]) VALUES ('clerk1', 'Clerk One', 1, 0), ('clerk2', 'Clerk Two', 1, 0)"))
        End With
        Dim frmGroup As Form = Open("mnuusergroup_entry")
        Ctl(frmGroup, "txtGroupName").Text = "UG_CLERKS"
        Ctl(frmGroup, "txtDescription").Text = "Clerks"
        ' Each call opens the pick list from the button, focuses the row with the code and selects
        ' it.
        AddFromPickList(Of BrataTec.frmFunctionGroup_ListBox)(frmGroup, "btnAddFunctGroup", "FG_STOCK")
        AddFromPickList(Of BrataTec.frmFunctionGroup_ListBox)(frmGroup, "btnAddFunctGroup", "FG_VIEW")
        AddFromPickList(Of BrataTec.frmUserListBox)(frmGroup, "btnAdd", "clerk1")
        AddFromPickList(Of BrataTec.frmUserListBox)(frmGroup, "btnAdd", "clerk2")
        ' Picking members must leave the group code being entered as it was.
        Assert.Equal("UG_CLERKS", Ctl(frmGroup, "txtGroupName").Text)
        Ctl(frmGroup, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        frmGroup.Close()

        frmGroup = EditFromListing(Of BrataTec.frmUserGroup)("mnuusergroup_listing", "UG_CLERKS")
        Assert.Equal("UG_CLERKS", Ctl(frmGroup, "txtGroupName").Text)
        ' Function groups are asserted in the order added; members are sorted first, since their
        ' shown order is not part of the check.
        Assert.Equal({"FG_STOCK", "FG_VIEW"}, TreeShown(Ctl(frmGroup, "tlFunctionGroup")))
        Assert.Equal({"clerk1", "clerk2"}, TreeShown(Ctl(frmGroup, "tlMembers")).OrderBy(Function(s) s))
        Ctl(frmGroup, "txtDescription").Text = "Clerks and typists"
        ' The remove button works on the focused node, so FG_VIEW is focused first.
        Ctl(frmGroup, "tlFunctionGroup").FocusedNode = TreeNodeOf(Ctl(frmGroup, "tlFunctionGroup"), "FG_VIEW")
        Ctl(frmGroup, "btnRemoveFunctGroup").PerformClick()
        Ctl(frmGroup, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())

        ' The saved screen is cleared for the next group; the same one is picked again.
        Assert.Equal("", Ctl(frmGroup, "txtGroupName").Text)
        AddFromPickList(Of BrataTec.frmUserGroup_ListBox)(frmGroup, "btnBrowseUserGroup", "UG_CLERKS")
        ' Picking the saved group reloads it, so the new description and the one function group
        ' left show what the edit saved.
        Assert.Equal("Clerks and typists", Ctl(frmGroup, "txtDescription").Text)
        Assert.Equal({"FG_STOCK"}, TreeShown(Ctl(frmGroup, "tlFunctionGroup")))
        Assert.Equal({"clerk1", "clerk2"}, TreeShown(Ctl(frmGroup, "tlMembers")).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub UserGroup_PickedAgainAfterAClear_ClosesWithoutAskingWhenUnchanged()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [UserGroup] ([Code], [Description], [Notes], [CreatedDateTime], [LastUpdatedDateTime]) VALUES ('UG_CLERKS', 'Clerks', '', GETDATE(), GETDATE())"))
            Assert.True(.ExecSQL("INSERT INTO [FunctionGroup] ([Code], [Description]) VALUES ('FG_STOCK', 'Stock')"))
            ' Each link INSERT joins every row of two tables, which hold one row each here, so it
            ' makes exactly one link.
            Assert.True(.ExecSQL("INSERT INTO [UserGroup_FunctionGroup] ([UserGroupID], [FunctionGroupID]) SELECT G.[ID], F.[ID] FROM [UserGroup] AS G, [FunctionGroup] AS F"))
            Assert.True(.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) SELECT U.[ID], G.[ID] FROM [User] AS U, [UserGroup] AS G WHERE U.[Username] = 'admin'"))
        End With
        Dim frmGroup As Form = EditFromListing(Of BrataTec.frmUserGroup)("mnuusergroup_listing", "UG_CLERKS")
        ' Clear empties the screen; picking the same group again must leave nothing changed
        ' against what was loaded.
        Ctl(frmGroup, "btnClear").PerformClick()
        AddFromPickList(Of BrataTec.frmUserGroup_ListBox)(frmGroup, "btnBrowseUserGroup", "UG_CLERKS")
        Assert.Equal({"FG_STOCK"}, TreeShown(Ctl(frmGroup, "tlFunctionGroup")))
        Ctl(frmGroup, "btnExit").PerformClick()
        ' With messages suppressed, a question about unsaved changes would be in the history; an
        ' empty one and a disposed screen show Exit closed it straight away.
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Assert.True(frmGroup.IsDisposed)
    End Sub

    <Fact>
    Public Sub FunctionGroup_FunctionsAndUserGroups_ShownWhenReopenedAndAfterAnEdit()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Function] ([Code], [Description], [Type], [SortingPosition]) VALUES ('mnuStockCount', 'Stock Count', 2, 1), ('mnuBins', 'Bins', 2, 2), ('mnuLabels', 'Labels', 2, 3)"))
            Assert.True(.ExecSQL("INSERT INTO [UserGroup] ([Code], [Description]) VALUES ('UG_CLERKS', 'Clerks'), ('UG_STORE', 'Store')"))
        End With
        Dim frmGroup As Form = Open("mnufunctiongroup_entry")
        Ctl(frmGroup, "txtGroupName").Text = "FG_STOCK"
        Ctl(frmGroup, "txtDescription").Text = "Stock"
        ' Function rows are found by their description, the first value each node shows.
        TreeNodeOf(Ctl(frmGroup, "tlLANTAVIAFunctions"), "Stock Count").Checked = True
        TreeNodeOf(Ctl(frmGroup, "tlLANTAVIAFunctions"), "Bins").Checked = True
        AddFromPickList(Of BrataTec.frmUserGroup_ListBox)(frmGroup, "btnAddUserGroup", "UG_CLERKS")
        AddFromPickList(Of BrataTec.frmUserGroup_ListBox)(frmGroup, "btnAddUserGroup", "UG_STORE")
        Ctl(frmGroup, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        frmGroup.Close()

        frmGroup = EditFromListing(Of BrataTec.frmFunctionGroup)("mnufunctiongroup_listing", "FG_STOCK")
        Assert.Equal("FG_STOCK", Ctl(frmGroup, "txtGroupName").Text)
        Assert.Equal({"UG_CLERKS", "UG_STORE"}, TreeShown(Ctl(frmGroup, "tlUserGroup")))
        ' bTicked True lists only the checked functions, in tree order.
        Assert.Equal({"Stock Count", "Bins"}, TreeShown(Ctl(frmGroup, "tlLANTAVIAFunctions"), True))
        ' Unticks Bins, ticks Labels and then drops UG_STORE, so the reopened screen must show
        ' only the new ticks and one group.
        TreeNodeOf(Ctl(frmGroup, "tlLANTAVIAFunctions"), "Bins").Checked = False
        TreeNodeOf(Ctl(frmGroup, "tlLANTAVIAFunctions"), "Labels").Checked = True
        Ctl(frmGroup, "tlUserGroup").FocusedNode = TreeNodeOf(Ctl(frmGroup, "tlUserGroup"), "UG_STORE")
        Ctl(frmGroup, "btnRemoveUserGroup").PerformClick()
        Ctl(frmGroup, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        frmGroup.Close()

        frmGroup = EditFromListing(Of BrataTec.frmFunctionGroup)("mnufunctiongroup_listing", "FG_STOCK")
        Assert.Equal({"UG_CLERKS"}, TreeShown(Ctl(frmGroup, "tlUserGroup")))
        Assert.Equal({"Stock Count", "Labels"}, TreeShown(Ctl(frmGroup, "tlLANTAVIAFunctions"), True))

        ' A new group under a code in use is refused, and the screen stays open with what was typed.
        frmGroup = Open("mnufunctiongroup_entry")
        Ctl(frmGroup, "txtGroupName").Text = "FG_STOCK"
        Ctl(frmGroup, "btnSave").PerformClick()
        ' The refusal is the single message frmFunctionGroup_7.
        Assert.Equal(vbCrLf & gchlHandler.GetMLMessage("frmFunctionGroup_7"), gchlHandler.GetMessageHistory())
        ' Not disposed: the refused save leaves the screen open with what was typed.
        Assert.False(frmGroup.IsDisposed)
    End Sub

    ''' <summary>Adds a function on the functions screen as its New item does, with the type at iType in the dialog.</summary>
    Private Shared Sub AddFunction(ByVal frmFunctions As Form, ByVal sName As String, ByVal sTitle As String, Optional ByVal iType As Integer = 0)
        ' As a click on the tree's empty space leaves no node focused: the new function is a top one.
        Ctl(frmFunctions, "trvFunctions").FocusedNode = Nothing
        ' The item dialog is filled and saved while the menu click waits for it.
        WithDialog(Of BrataTec.frmFunctionItem)(Sub() Member(frmFunctions, "mnuAdd").PerformClick(),
                                               Sub(frmItem)
                                                   Ctl(frmItem, "txtName").Text = sName
                                                   Ctl(frmItem, "txtTitle").Text = sTitle
                                                   Ctl(frmItem, "txtNotes").Text = "new function"
                                                   ' iType picks the entry at that index in the
                                                   ' dialog's type list.
                                                   Ctl(frmItem, "cmbType").SelectedIndex = iType
                                                   Ctl(frmItem, "btnSave").PerformClick()
                                               End Sub)
    End Sub

    <Fact>
    Public Sub Functions_TwoAddedAndSavedAtOnce_AndARetitle_ShownWhenReopened()
        Dim frmFunctions As Form = Open("mnufunction_edit")
        AddFunction(frmFunctions, "mnuStockCount", "Stock Count")
        ' Both functions are only added to the tree here; the single save below writes them
        ' together.
        AddFunction(frmFunctions, "mnuStockMoves", "Stock Moves")
        Ctl(frmFunctions, "btnSave").PerformClick()
        ' The save raises exactly one message, frmFunction_3.
        Assert.Equal(vbCrLf & gchlHandler.GetMLMessage("frmFunction_3"), gchlHandler.GetMessageHistory())
        frmFunctions.Close()

        frmFunctions = Open("mnufunction_edit")
        Assert.Equal({"Stock Count", "Stock Moves"}, TreeShown(Ctl(frmFunctions, "trvFunctions")))
        ' Edit works on the focused node, so Stock Moves is focused first.
        Ctl(frmFunctions, "trvFunctions").FocusedNode = TreeNodeOf(Ctl(frmFunctions, "trvFunctions"), "Stock Moves")
        WithDialog(Of BrataTec.frmFunctionItem)(Sub() Member(frmFunctions, "mnuEdit").PerformClick(),
                                               Sub(frmItem)
                                                   Ctl(frmItem, "txtTitle").Text = "Stock Movements"
                                                   Ctl(frmItem, "btnSave").PerformClick()
                                               End Sub)
        ' Saved without a check on the history; the reopened screen below checks the result.
        Ctl(frmFunctions, "btnSave").PerformClick()
        frmFunctions.Close()

        frmFunctions = Open("mnufunction_edit")
        Assert.Equal({"Stock Count", "Stock Movements"}, TreeShown(Ctl(frmFunctions, "trvFunctions")))

        ' Insert Before puts the new function beside the focused one, not under it.
        Ctl(frmFunctions, "trvFunctions").FocusedNode = TreeNodeOf(Ctl(frmFunctions, "trvFunctions"), "Stock Movements")
        WithDialog(Of BrataTec.frmFunctionItem)(Sub() Member(frmFunctions, "mnuInsertBefore").PerformClick(),
                                               Sub(frmItem)
                                                   Ctl(frmItem, "txtName").Text = "mnuStockCheck"
                                                   Ctl(frmItem, "txtTitle").Text = "Stock Check"
                                                   Ctl(frmItem, "txtNotes").Text = "new function"
                                                   Ctl(frmItem, "cmbType").SelectedIndex = 0
                                                   Ctl(frmItem, "btnSave").PerformClick()
                                               End Sub)
        Ctl(frmFunctions, "btnSave").PerformClick()
        frmFunctions.Close()
        frmFunctions = Open("mnufunction_edit")
        Assert.Equal({"Stock Count", "Stock Check", "Stock Movements"}, TreeShown(Ctl(frmFunctions, "trvFunctions")))
        ' ParentNode Nothing means the function was saved at the top level, beside Stock Movements
        ' rather than under it.
        Assert.Null(TreeNodeOf(Ctl(frmFunctions, "trvFunctions"), "Stock Check").ParentNode)
    End Sub

    <Fact>
    Public Sub WebMenuFunction_SavedOnWebFunctions_ShownOnTheWebFunctionGroup()
        Dim frmFunctions As Form = Open("mnuwebfunction_edit")
        AddFunction(frmFunctions, "webTrackOrders", "Track Orders", 0)
        ' The two functions differ in the type entry picked, 0 and 1.
        AddFunction(frmFunctions, "webShowPrices", "Show Prices", 1)
        Ctl(frmFunctions, "btnSave").PerformClick()
        Assert.Equal({"Track Orders", "Show Prices"}, TreeShown(Ctl(frmFunctions, "trvFunctions")))
        frmFunctions.Close()

        Dim frmGroup As Form = Open("mnuwebfunctiongroup_entry")
        ' The web function group lists only the function added with type entry 0.
        Assert.Equal({"Track Orders"}, TreeShown(Ctl(frmGroup, "tlLANTAVIAFunctions")))
    End Sub

    <Fact>
    Public Sub User_WarehouseRestrictionsWithThePreferenceOn_ShownWhenReopened()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('MAIN', 'Main store'), ('NORTH', 'North depot')"))
            ' As an admin sets it in Client Preferences, group USER.
            Assert.True(.ExecSQL("UPDATE [ClientPreferences] SET [DefaultID] = (SELECT [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes') WHERE [FieldName] = 'SHOW_WAREHOUSE_RESTRICTION'"))
        End With
        ' The preference cache was filled at the start, so the group is reset again for the screen
        ' to read the changed value.
        DBStructure.clsDefaultValueVar.ResetGroup(gtypConnection, "USER")
        Dim frmUser As Form = Open("mnuadduser")
        ' The restriction box shows only because of the preference set above.
        Assert.True(Ctl(frmUser, "chkRestrictWarehouses").Visible)
        Ctl(frmUser, "txtUsername").Text = "store1"
        Ctl(frmUser, "txtPassword").Text = "pass1234"
        Ctl(frmUser, "txtConfPassword").Text = "pass1234"
        Ctl(frmUser, "txtName").Text = "Sam Store"
        Ctl(frmUser, "chkSuperUser").Checked = True
        Ctl(frmUser, "chkRestrictWarehouses").Checked = True
        TypeInCell(Ctl(frmUser, "grdWarehouses"), 0, "Warehouse", "MAIN")
        TypeInCell(Ctl(frmUser, "grdWarehouses"), 1, "Warehouse", "NORTH")
        Ctl(frmUser, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Dim lUserID As Long = Scalar("SELECT [ID] FROM [User] WHERE [Username] = 'store1'")
        frmUser.Close()

        frmUser = OpenUser(lUserID)
        Assert.True(Ctl(frmUser, "chkRestrictWarehouses").Checked)
        ' Each row reads as its visible cells joined, code then description; blank rows such as
        ' the grid's new-row line are dropped.
        Assert.Equal({"MAIN Main store", "NORTH North depot"}, GridShown(Ctl(frmUser, "grdWarehouses")).Where(Function(s) s <> ""))
        Assert.True(Ctl(frmUser, "chkSuperUser").Checked)
    End Sub

    <Fact>
    Public Sub User_AddedWithThePreferenceNotToStorePasswords_LogsInAndNoPasswordIsStored()
        ' As an admin sets it in Client Preferences, group USER.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("UPDATE [ClientPreferences] SET [DefaultID] = (SELECT [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes') WHERE [FieldName] = 'DO_NOT_POPULATE_PASSWORD'"))
        ' Reset again so the screen reads the changed preference rather than the one cached at the
        ' start.
        DBStructure.clsDefaultValueVar.ResetGroup(gtypConnection, "USER")
        Dim frmUser As Form = Open("mnuadduser")
        Ctl(frmUser, "txtUsername").Text = "jsmith"
        Ctl(frmUser, "txtPassword").Text = "pass1234"
        Ctl(frmUser, "txtConfPassword").Text = "pass1234"
        Ctl(frmUser, "txtCountry").Text = "AU"
        Ctl(frmUser, "txtCountry").LookupCode(False)
        Ctl(frmUser, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        ' ISNULL turns a NULL password into an empty text, so the assert passes whether the column
        ' holds NULL or an empty text.
        Assert.Equal("", Scalar("SELECT ISNULL([Password], '') FROM [User] WHERE [Username] = 'jsmith'"))
        ' Restart asserts the login, so jsmith must still log in with pass1234 though no password
        ' is stored.
        Restart("jsmith", "pass1234")
    End Sub

    ''' <summary>Types sText into the cell under the header sHeader in row iRow of a grid, as a user does.</summary>
    Private Shared Sub TypeInCell(ByVal ctlGrid As Control, ByVal iRow As Integer, ByVal sHeader As String, ByVal sText As String)
        Dim dgvGrid As DataGridView = ctlGrid.Controls.OfType(Of DataGridView).Single
        ' Finds the cell by its column header, so column order does not matter; First throws when
        ' no column has the header.
        dgvGrid.CurrentCell = dgvGrid.Rows(iRow).Cells.Cast(Of DataGridViewCell).First(Function(dgcCell) dgcCell.OwningColumn.HeaderText = sHeader)
        ' BeginEdit(True) selects the cell's whole text so the typed value replaces it; EndEdit
        ' commits it as leaving the cell would.
        dgvGrid.BeginEdit(True)
        ' EditingControl is Nothing if the edit did not start, and this line then throws.
        dgvGrid.EditingControl.Text = sText
        dgvGrid.EndEdit()
    End Sub

    ''' <summary>The rows a grid shows, each its visible cells' texts joined by a space.</summary>
    Private Shared Function GridShown(ByVal ctlGrid As Control) As List(Of String)
        Dim dgvGrid As DataGridView = ctlGrid.Controls.OfType(Of DataGridView).Single
        ' FormattedValue is what the cell displays; Trim removes the spaces that empty cells leave
        ' at either end, so a row of empty cells gives an empty text.
        Return dgvGrid.Rows.Cast(Of DataGridViewRow).Select(Function(dgrRow) String.Join(" ", dgrRow.Cells.Cast(Of DataGridViewCell).Where(Function(dgcCell) dgcCell.Visible).Select(Function(dgcCell) dgcCell.FormattedValue.ToString)).Trim).ToList
    End Function

    <Fact>
    Public Sub UserPermissions_ShowTheNewUsersRights()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Function] ([Code], [Description], [Type]) VALUES ('mnuUserListing', 'Users', 2)"))
            Assert.True(.ExecSQL("INSERT INTO [Function] ([Code], [Description], [Type], [SortingPosition]) VALUES ('mnuAddUser', 'User - Entry', 2, 1)"))
            Assert.True(.ExecSQL("INSERT INTO [User] ([Username], [Active], [RestrictWarehouses]) VALUES ('clerk', 1, 0)"))
            Assert.True(.ExecSQL("INSERT INTO [UserGroup] ([Code]) VALUES ('CLERKS')"))
            Assert.True(.ExecSQL("INSERT INTO [FunctionGroup] ([Code]) VALUES ('USERS')"))
            Assert.True(.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) SELECT U.[ID], G.[ID] FROM [User] AS U, [UserGroup] AS G WHERE U.[Username] = 'clerk'"))
            Assert.True(.ExecSQL("INSERT INTO [UserGroup_FunctionGroup] ([UserGroupID], [FunctionGroupID]) SELECT G.[ID], F.[ID] FROM [UserGroup] AS G, [FunctionGroup] AS F"))
            ' clerk is in CLERKS, which holds the function group USERS, which holds mnuUserListing
            ' but not mnuAddUser.
            Assert.True(.ExecSQL("INSERT INTO [Function_FunctionGroup] ([FunctionID], [FunctionGroupID]) SELECT F.[ID], G.[ID] FROM [Function] AS F, [FunctionGroup] AS G WHERE F.[Code] = 'mnuUserListing'"))
        End With
        Dim frmRights As Form = Open("mnuuserpermissions")
        Ctl(frmRights, "txtUserName").Text = "clerk"
        ' Looking up the user fills the function tree with that user's rights.
        Ctl(frmRights, "txtUserName").LookupCode(False)
        Dim dicChecked As New Dictionary(Of String, CheckState)
        ' Only top-level nodes are read, keyed by NodeInfo.Name; a name met twice keeps its last
        ' state.
        For Each ndeFunction In Ctl(frmRights, "tlFunctions").Nodes
            dicChecked(ndeFunction.NodeInfo.Name) = ndeFunction.CheckState
        Next
        ' mnuUserListing is granted through the group chain, so Checked; mnuAddUser is in no group
        ' of clerk, so Unchecked.
        Assert.Equal(CheckState.Checked, dicChecked("mnuUserListing"))
        Assert.Equal(CheckState.Unchecked, dicChecked("mnuAddUser"))
    End Sub

    <Fact>
    Public Sub ChangePassword_NewOneLogsIn()
        ' The screen is returned unshown; it is shown here, and DoEvents lets its load run before
        ' the fields are filled.
        Dim frmPassword As Form = gsecSecurity.ChangePassword()
        frmPassword.Show()
        Application.DoEvents()
        Ctl(frmPassword, "txtOldPassword").Text = "admin"
        Ctl(frmPassword, "txtNewPassword").Text = "secret9"
        Ctl(frmPassword, "txtConfirmPassword").Text = "secret9"
        Ctl(frmPassword, "btnSave").PerformClick()
        ' Restart asserts that admin logs in with the new password.
        Restart("admin", "secret9")
        ' After the restart the old password must be refused.
        Assert.False(gsecSecurity.Login("admin", "admin", False))
    End Sub

End Class
