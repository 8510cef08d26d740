' Lists the screens the logged-in user may open and opens the chosen one. It also builds screens
' by name for other code. The constructor reads gchlHandler, gsecSecurity and gtypConnection, so
' Mod_Start.Initialise and Login must succeed before the menu is created. OpenScreen dispatches
' the chosen item: a few special names get their own handling, and the rest go through
' GetMenuForm. GetMenuForm checks permission and then calls GetForm. GetForm maps a name to a new
' screen instance and sets its Mode through late binding from the name's suffix.
Imports LANTAVIA.Enums

''' <summary>
''' The client's menu and the handler's application object: lists the screens the user may open
''' (SecurityClass.Permission on each menu name) and change password. GetForm and GetMenuForm are
''' what the screens and lookup boxes call on CentralHandler.ApplicationObject.
''' </summary>
Friend Class frmMenu
    Inherits Form

    ''' <summary>
    ''' This name is not in _saScreens and is never checked with Permission, so Change Password is
    ''' always offered.
    ''' </summary>
    Private Const cChangePassword As String = "mnuchangepassword"

    ''' <summary>Menu name and caption of each screen the menu offers.</summary>
    Private ReadOnly _saScreens(,) As String = {
        {"mnuuserlisting", "Users"}, {"mnuadduser", "User - Entry"},
        {"mnuusergroup_listing", "User Groups"}, {"mnuusergroup_entry", "User Group - Entry"},
        {"mnufunctiongroup_listing", "Function Groups"}, {"mnufunctiongroup_entry", "Function Group - Entry"},
        {"mnuwebfunctiongroup_listing", "Web Function Groups"}, {"mnuwebfunctiongroup_entry", "Web Function Group - Entry"},
        {"mnufunction_listing", "Functions"}, {"mnufunction_edit", "Maintain Functions"}, {"mnuwebfunction_edit", "Maintain Web Functions"},
        {"mnufunctionusers", "Function Users"},
        {"mnuuserpermissions", "User Permissions"}, {"mnuchangeauthorisation", "Change Authorisation"},
        {"mnupricing_listing", "Pricing Listing"}, {"mnupricing_entry", "Pricing - Entry"},
        {"mnupromotionprice", "Promotion Prices"},
        {"mnuproductpricelevels_listing", "Product Price Levels"}, {"mnuproductpricelevels_entry", "Product Price Levels - Entry"},
        {"mnupricelevel", "Price Levels"}, {"mnupricingmethodpriority_edit", "Pricing Method Priority"}, {"mnurounding", "Rounding"},
        {"mnucustomerrateprinting", "Customer Rate Printing"},
        {"mnuclientpreferences", "Client Preferences"}, {"mnuclientpreferencesuser_edit", "Client Preferences - User"},
        {"mnuclientprefvalues_listing", "Client Preference Values"},
        {"mnunumberselection", "Number Selection"}, {"mnutextselection", "Text Selection"}, {"mnulogviewer", "System Log"}}

    ''' <summary>
    ''' Each item shows its caption (Value), and SelectedValue gives its menu name (Key).
    ''' </summary>
    Private ReadOnly lstScreens As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "Value", .ValueMember = "Key"}

    Public Sub New()
        ' Login has set UserName by now, so the title shows who is logged in.
        Text = "LANTAVIA - " & gchlHandler.UserName
        ClientSize = New Size(320, 480)
        StartPosition = FormStartPosition.CenterScreen
        ' Change Password always comes first; after it, the screens follow in the order of
        ' _saScreens.
        Dim lstItems As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)(cChangePassword, "Change Password")}
        For iCount As Integer = 0 To _saScreens.GetUpperBound(0)
            ' A screen is listed only when Permission is True for its menu name.
            If gsecSecurity.Permission(_saScreens(iCount, 0)) Then lstItems.Add(New KeyValuePair(Of String, String)(_saScreens(iCount, 0), _saScreens(iCount, 1)))
        Next
        lstScreens.DataSource = lstItems
        Controls.Add(lstScreens)
        Dim stsBar As New StatusStrip
        stsBar.Items.Add(New ToolStripStatusLabel)
        Controls.Add(stsBar)
        AddHandler lstScreens.DoubleClick, Sub() OpenScreen()
        ' Enter in the list does the same as a double click.
        AddHandler lstScreens.KeyDown, Sub(sender As Object, e As KeyEventArgs) If e.KeyCode = Keys.Enter Then OpenScreen()
    End Sub

    Friend Sub OpenScreen()
        Try
            If lstScreens.SelectedValue Is Nothing Then Exit Sub
            If lstScreens.SelectedValue.ToString = cChangePassword Then
                ' The returned form is disposed when the modal dialog closes.
                Using frmPassword As Form = gsecSecurity.ChangePassword()
                    frmPassword.ShowDialog(Me)
                End Using
            ElseIf lstScreens.SelectedValue.ToString = "mnucustomerrateprinting" Then
                ' This name prints the customer price list at once instead of showing the screen
                ' GetForm would build for it.
                DBStructure.clsDynamicPricing.PrintCustomerPriceList(gtypConnection)
            ElseIf lstScreens.SelectedValue.ToString = "mnuclientpreferences" Then
                ' Client Preferences needs a group chosen first, so it does not go straight to
                ' GetMenuForm.
                OpenClientPreferences()
            Else
                ' GetMenuForm checks permission again and shows the screen itself because bShow is
                ' True.
                GetMenuForm(lstScreens.SelectedValue.ToString, True)
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' frmClientPreferences edits one preference group, which its caller hands it: asks for the
    ''' group's code (as the preference values listing shows it) and opens that group.
    ''' </summary>
    Private Sub OpenClientPreferences()
        Dim frmGroup As New DBStructure.frmTextSelection(gtypConnection) With {.HeaderText = "Client Preferences", .SelectionText = "Preference group"}
        frmGroup.ShowDialog(Me)
        ' Successful is False when the user leaves the text selection without entering text, and
        ' then nothing opens.
        If Not frmGroup.Successful Then Exit Sub
        ' The code is trimmed and upper-cased before the lookup: " retail " is looked up as
        ' "RETAIL".
        Dim typGroup As LANTAVIA.Entities.cls_Param = DBStructure.clsParamVar.GetClass(gtypConnection, "CLIENT_PREFERENCES_GROUPNAME", ReturnTypes.Code, frmGroup.EnteredText.Trim.ToUpper)
        ' ID 0 means no preference group has that code.
        If typGroup.ID = 0 Then
            MsgBox("No preference group " & frmGroup.EnteredText.Trim.ToUpper & ".", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' bShow is False so that Mode and the group can be set before the form is shown.
        Dim frmPrefs As DBStructure.frmClientPreferences = CType(GetMenuForm("mnuclientpreferences", False), DBStructure.frmClientPreferences)
        ' The name "mnuclientpreferences" has no suffix that GetForm maps to a Mode, so Edit is
        ' set here.
        frmPrefs.Mode = enumFormOpeningMode.Edit
        frmPrefs.GroupNameID = typGroup.ID
        frmPrefs.GroupName = typGroup.Code
        frmPrefs.Show()
    End Sub

    ''' <summary>
    ''' The screen of a menu name, when the user has permission for it (Nothing otherwise); shown
    ''' at once when bShow is True.
    ''' </summary>
    Public Function GetMenuForm(ByVal sMenuName As String, ByVal bShow As Boolean) As Form
        ' Permission is checked before any instance is created, so a denied name never builds a
        ' form.
        If Not gsecSecurity.Permission(sMenuName) Then Return Nothing
        Dim frmScreen As Form = GetForm(sMenuName)
        ' Unknown names give Nothing from GetForm and are not shown.
        If bShow AndAlso frmScreen IsNot Nothing Then frmScreen.Show()
        Return frmScreen
    End Function

    ''' <summary>
    ''' A new instance of the screen a menu or listbox name stands for, in the mode its name ends
    ''' with (_entry/mnuadd, _edit/mnuedit, _view/mnuview, listbox, listing); for a lookup's browse
    ''' name whose listing this program does not hold, frmBrowseListing; Nothing for any other name.
    ''' </summary>
    Public Function GetForm(ByVal sName As String) As Form
        Dim frmScreen As Form = Nothing
        ' Matching is done on the lower-cased name, so any casing of a menu name selects its
        ' screen.
        Dim sMenuName As String = sName.ToLower
        Select Case sMenuName
            Case "mnuuserlisting", "mnuuserlistbox"
                frmScreen = New BrataTec.frmUserListBox
            Case "mnuadduser", "mnuedituser", "mnuviewuser"
                frmScreen = New BrataTec.frmUser
            Case "mnuusergroup_listing", "mnuusergroup_listbox"
                frmScreen = New BrataTec.frmUserGroup_ListBox
            Case "mnuusergroup_entry", "mnuusergroup_edit", "mnuusergroup_view"
                frmScreen = New BrataTec.frmUserGroup
            Case "mnufunctiongroup_listing", "mnufunctiongroup_listbox", "mnuwebfunctiongroup_listing", "mnuwebfunctiongroup_listbox"
                ' A name starting with "mnuweb" opens the same screen for web groups:
                ' "mnuwebfunctiongroup_listing" sets IsWebGroup True.
                frmScreen = New BrataTec.frmFunctionGroup_ListBox With {.IsWebGroup = sMenuName.StartsWith("mnuweb")}
            Case "mnufunctiongroup_entry", "mnufunctiongroup_edit", "mnufunctiongroup_view", "mnuwebfunctiongroup_entry", "mnuwebfunctiongroup_edit", "mnuwebfunctiongroup_view"
                frmScreen = New BrataTec.frmFunctionGroup With {.IsWebGroup = sMenuName.StartsWith("mnuweb")}
            Case "mnufunction_listing", "mnufunction_listbox"
                frmScreen = New BrataTec.frmFunctionListing
            Case "mnufunction_edit", "mnuwebfunction_edit"
                frmScreen = New BrataTec.frmFunction With {.WebMode = sMenuName.StartsWith("mnuweb")}
            Case "mnufunctionitem_entry"
                frmScreen = New BrataTec.frmFunctionItem
            Case "mnufunctionusers"
                frmScreen = New BrataTec.frmFunctionUsers
            Case "mnuuserpermissions"
                frmScreen = New BrataTec.frmUserPermissions
            Case "mnuchangeauthorisation"
                frmScreen = New BrataTec.frmChangeAuthorisation
            Case "mnupricing_listing"
                frmScreen = New DBStructure.frmPricing_Listing(gtypConnection) With {.PricingType = enumPricingType.TMS_Pricing}
            Case "mnupricing_entry", "mnupricing_edit", "mnuwmspricing_edit"
                ' This screen takes the handler, the common functions and the parameters instead
                ' of the connection vars.
                frmScreen = New DBStructure.frmPricing(gchlHandler, gcmlFunction, gprmParam)
            Case "mnupromotionprice"
                frmScreen = New DBStructure.frmPromotionPrice(gtypConnection)
            Case "mnuproductpricelevels_listing", "mnuproductpricelevels_listbox"
                frmScreen = New DBStructure.frmProductPriceLevelsListing(gtypConnection)
            Case "mnuproductpricelevels_entry", "mnuproductpricelevels_edit", "mnuproductpricelevels_view"
                frmScreen = New DBStructure.frmProductPriceLevels(gtypConnection)
            Case "mnuproductlistpricedate_listbox"
                ' This returns at once, so no Mode is set from the "listbox" suffix.
                Return New DBStructure.frmProductListPriceDateListing(gtypConnection)
            Case "mnupricelevel"
                frmScreen = New DBStructure.frmPriceLevel(gtypConnection)
            Case "mnupricingmethodpriority_edit"
                frmScreen = New DBStructure.frmPricingMethodPriority(gtypConnection)
            Case "mnurounding"
                frmScreen = New DBStructure.frmRounding(gtypConnection)
            Case "mnucustomerrateprinting"
                frmScreen = New DBStructure.frmCustomerRatePrinting(gtypConnection)
            Case "mnuclientpreferences"
                frmScreen = New DBStructure.frmClientPreferences(gtypConnection)
            Case "mnuclientpreferencesuser_edit"
                frmScreen = New DBStructure.frmClientPreferencesUser(gtypConnection)
            Case "mnuclientprefvalues_listing", "mnuclientprefvalues_listbox"
                frmScreen = New DBStructure.frmClientPrefValuesListing(gtypConnection)
            Case "mnugetvalue"
                frmScreen = New DBStructure.frmGetValue With {.ConnectionObject = gtypConnection}
            Case "mnunumberselection"
                frmScreen = New DBStructure.frmNumberSelection(gtypConnection)
            Case "mnuquestionbox"
                frmScreen = New DBStructure.frmQuestionBox With {.ConnectionObject = gtypConnection}
            Case "mnutextselection"
                frmScreen = New DBStructure.frmTextSelection(gtypConnection)
            Case "mnulogviewer"
                frmScreen = New LogSystem.frmLogViewer
            Case Else
                ' The original sName is passed, since the Queries comparer already ignores case.
                ' This early return also skips the Mode step.
                If frmBrowseListing.Queries.ContainsKey(sName) Then Return New frmBrowseListing(sName)
        End Select
        If frmScreen Is Nothing Then Return Nothing

        ' The screen is held as Object so Mode and Initialise can be called late-bound on any form
        ' type.
        Dim oScreen As Object = frmScreen
        ' Only the screens that have a Mode take the one their name ends with.
        If frmScreen.GetType.GetProperties.Any(Function(prpScreen) prpScreen.Name = "Mode") Then
            ' The checks run in order, so the first match wins. "mnuadduser" gives AddNew,
            ' "mnuusergroup_view" gives VIEW, "mnuusergroup_listbox" gives LISTBOX and
            ' "mnuuserlisting" gives LISTING. A name with none of these endings, such as
            ' "mnufunctionusers", keeps the screen's own Mode.
            If sMenuName.EndsWith("_entry") OrElse sMenuName.StartsWith("mnuadd") Then
                oScreen.Mode = enumFormOpeningMode.AddNew
            ElseIf sMenuName.EndsWith("_edit") OrElse sMenuName.StartsWith("mnuedit") Then
                oScreen.Mode = enumFormOpeningMode.Edit
            ElseIf sMenuName.EndsWith("_view") OrElse sMenuName.StartsWith("mnuview") Then
                oScreen.Mode = enumFormOpeningMode.VIEW
            ElseIf sMenuName.EndsWith("listbox") Then
                oScreen.Mode = enumFormOpeningMode.LISTBOX
            ElseIf sMenuName.EndsWith("listing") Then
                oScreen.Mode = enumFormOpeningMode.LISTING
            End If
        End If
        ' These two build their grid (and load their rows) in Initialise, once Mode is set.
        If TypeOf frmScreen Is DBStructure.frmPriceLevel OrElse TypeOf frmScreen Is DBStructure.frmPricingMethodPriority Then oScreen.Initialise()
        Return frmScreen
    End Function

End Class
