Imports Client

''' <summary>
''' The security screens as a user works them: the client's start (Mod_Start) on a new stand-in
''' database, admin logged in, each screen opened through the menu (frmMenu.GetMenuForm), its
''' fields filled and its buttons pressed. Messages are suppressed and read back from the handler.
''' </summary>
Public Class SecurityJobTests
    Implements IDisposable

    Private ReadOnly _sFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private _frmMain As frmMenu

    Public Sub New()
        Environment.CurrentDirectory = _sFolder
        File.Delete(Path.Combine(_sFolder, "SecurityTest.sqlite"))
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "SecurityTest"})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Restart("admin", "admin")
    End Sub

    ''' <summary>A new start of the client on the same database, logged in as sUser.</summary>
    Private Sub Restart(ByVal sUser As String, ByVal sPassword As String)
        If _frmMain IsNot Nothing Then Close()
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
        Assert.True(gsecSecurity.Login(sUser, sPassword, False), gchlHandler.GetMessageHistory())
        gchlHandler.UserName = sUser
        _frmMain = New frmMenu
        gchlHandler.ApplicationObject = _frmMain
    End Sub

    ''' <summary>The program's end: its screens closed, then the database.</summary>
    Private Sub Close()
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList
            frmOpen.Dispose()
        Next
        _frmMain.Dispose()
        gchlHandler.DatabaseObject.CloseDatabase()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>The screen of a menu name, shown, with its messages history cleared.</summary>
    Private Function Open(ByVal sMenuName As String) As Form
        Dim frmScreen As Form = _frmMain.GetMenuForm(sMenuName, True)
        Assert.NotNull(frmScreen)
        Application.DoEvents()
        gchlHandler.GetMessageHistory()
        Return frmScreen
    End Function

    Private Shared Function Ctl(ByVal frmScreen As Form, ByVal sName As String) As Object
        Return frmScreen.Controls.Find(sName, True).Single
    End Function

    Private Shared Function Scalar(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Object
        Dim dtsResult As DataSet = gtypConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
        Return dtsResult.Tables(0).Rows(0)(0)
    End Function

    ''' <summary>frmUser in edit mode on a user, as frmUserListBox opens it.</summary>
    Private Function OpenUser(ByVal lUserID As Long) As Form
        Dim frmEdit As BrataTec.frmUser = _frmMain.GetMenuForm("mnuedituser", False)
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
        Assert.False(Ctl(frmUser, "txtUsername").Properties.ReadOnly)
        Ctl(frmUser, "txtUsername").Text = "jsmith"
        Ctl(frmUser, "txtPassword").Text = "pass1234"
        Ctl(frmUser, "txtConfPassword").Text = "pass1234"
        Ctl(frmUser, "txtName").Text = "Jo Smith"
        Ctl(frmUser, "txtCountry").Text = "AU"
        Ctl(frmUser, "txtCountry").LookupCode(False)
        Ctl(frmUser, "btnSave").PerformClick()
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
        Dim tmrWait As New Timer With {.Interval = 50}
        AddHandler tmrWait.Tick, Sub()
                                     Dim frmDialog As T = Application.OpenForms.OfType(Of T).FirstOrDefault
                                     If frmDialog Is Nothing OrElse Not frmDialog.Visible Then Exit Sub
                                     tmrWait.Stop()
                                     aFill(frmDialog)
                                 End Sub
        tmrWait.Start()
        aOpen()
        tmrWait.Dispose()
    End Sub

    Private Shared Function Member(ByVal frmScreen As Form, ByVal sName As String) As Object
        Return frmScreen.GetType.GetProperty(sName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frmScreen)
    End Function

    <Fact>
    Public Sub User_EmptyCode_RefusedWithTheFormsOwnMessage()
        Dim frmUser As Form = Open("mnuadduser")
        Ctl(frmUser, "txtPassword").Text = "pass1234"
        Ctl(frmUser, "txtConfPassword").Text = "pass1234"
        Ctl(frmUser, "btnSave").PerformClick()
        Dim sMessage As String = gchlHandler.GetMLMessage("frmUser_3")
        Assert.NotEqual("frmUser_3", sMessage)
        Assert.Equal(vbCrLf & sMessage, gchlHandler.GetMessageHistory())
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM [User]")))
    End Sub

    <Fact>
    Public Sub UserGroupAndFunctionGroup_CreatedAndJoinedToFunctions()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Function] ([Code], [Description], [Type]) VALUES ('mnuUserListing', 'Users', 2)"))
        Dim lFunctionID As Long = Scalar("SELECT [ID] FROM [Function] WHERE [Code] = 'mnuUserListing'")

        Dim frmGroup As Form = Open("mnufunctiongroup_entry")
        Ctl(frmGroup, "txtGroupName").Text = "USERS"
        Ctl(frmGroup, "txtDescription").Text = "User screens"
        For Each ndeFunction In Ctl(frmGroup, "tlLANTAVIAFunctions").Nodes
            If ndeFunction.Tag = lFunctionID Then ndeFunction.Checked = True
        Next
        Ctl(frmGroup, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Dim lFunctionGroupID As Long = Scalar("SELECT [ID] FROM [FunctionGroup] WHERE [Code] = 'USERS'")
        Assert.Equal(lFunctionGroupID, CLng(Scalar("SELECT [FunctionGroupID] FROM [Function_FunctionGroup] WHERE [FunctionID] = @FunctionID", New Hashtable From {{"@FunctionID", lFunctionID}})))

        frmGroup = Open("mnuusergroup_entry")
        Ctl(frmGroup, "txtGroupName").Text = "CLERKS"
        Ctl(frmGroup, "txtDescription").Text = "Clerks"
        ' As btnAddFunctGroup adds the group picked in frmFunctionGroup_ListBox.
        Ctl(frmGroup, "tlFunctionGroup").AppendNode(New Object() {"USERS"}, -1).Tag = lFunctionGroupID
        Ctl(frmGroup, "btnSave").PerformClick()
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Assert.Equal(lFunctionGroupID, CLng(Scalar("SELECT [UserGroup_FunctionGroup].[FunctionGroupID] FROM [UserGroup_FunctionGroup] INNER JOIN [UserGroup] ON [UserGroup].[ID] = [UserGroup_FunctionGroup].[UserGroupID] WHERE [UserGroup].[Code] = 'CLERKS'")))
    End Sub

    <Fact>
    Public Sub Function_AddedThroughFunctionItem_IsListed()
        Dim frmFunctions As Form = Open("mnufunction_edit")
        WithDialog(Of BrataTec.frmFunctionItem)(Sub() Member(frmFunctions, "mnuAdd").PerformClick(),
                                               Sub(frmItem)
                                                   Ctl(frmItem, "txtName").Text = "mnuStockCount"
                                                   Ctl(frmItem, "txtTitle").Text = "Stock Count"
                                                   Ctl(frmItem, "txtNotes").Text = "new function"
                                                   Ctl(frmItem, "cmbType").SelectedIndex = 0
                                                   Ctl(frmItem, "btnSave").PerformClick()
                                               End Sub)
        Ctl(frmFunctions, "btnSave").PerformClick()
        Assert.Equal("Stock Count", Scalar("SELECT [Description] FROM [Function] WHERE [Code] = 'mnuStockCount'"))

        Dim frmListing As AdvancedSearch.Listing = Open("mnufunction_listing")
        frmListing.ListData()
        Dim dvwListed As DataView = frmListing.dgListing.DataSource
        Assert.Contains("mnuStockCount", dvwListed.Cast(Of DataRowView).Select(Function(drv) drv("Code").ToString))
    End Sub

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
            Assert.True(.ExecSQL("INSERT INTO [Function_FunctionGroup] ([FunctionID], [FunctionGroupID]) SELECT F.[ID], G.[ID] FROM [Function] AS F, [FunctionGroup] AS G WHERE F.[Code] = 'mnuUserListing'"))
        End With
        Dim frmRights As Form = Open("mnuuserpermissions")
        Ctl(frmRights, "txtUserName").Text = "clerk"
        Ctl(frmRights, "txtUserName").LookupCode(False)
        Dim dicChecked As New Dictionary(Of String, CheckState)
        For Each ndeFunction In Ctl(frmRights, "tlFunctions").Nodes
            dicChecked(ndeFunction.NodeInfo.Name) = ndeFunction.CheckState
        Next
        Assert.Equal(CheckState.Checked, dicChecked("mnuUserListing"))
        Assert.Equal(CheckState.Unchecked, dicChecked("mnuAddUser"))
    End Sub

    <Fact>
    Public Sub ChangePassword_NewOneLogsIn()
        Dim frmPassword As Form = gsecSecurity.ChangePassword()
        frmPassword.Show()
        Application.DoEvents()
        Ctl(frmPassword, "txtOldPassword").Text = "admin"
        Ctl(frmPassword, "txtNewPassword").Text = "secret9"
        Ctl(frmPassword, "txtConfirmPassword").Text = "secret9"
        Ctl(frmPassword, "btnSave").PerformClick()
        Restart("admin", "secret9")
        Assert.False(gsecSecurity.Login("admin", "admin", False))
    End Sub

End Class
