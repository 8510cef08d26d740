''' <summary>
''' Builds a form for editing one group's client preferences: one row of controls per active
''' preference field, filled with the group's stored values and protected by a record lock while
''' open. On Load, the lock type is read. Only in Edit mode with a positive group ID does
''' LoadClientPreferences run; it queries the fields, has GenerateDynamicFields lay out the rows,
''' then calls LoadDataToForm to fill them and take the lock. Rows are found later only by control
''' names built from each field's Code with the prefixes txtDefault_, chkHide_ and chkMandatory_, so
''' those names tie layout, loading, browsing and saving together. Saving requires the lock check to
''' pass and then reloads without locking again. Closing releases the lock only if this form took
''' it.
''' </summary>
Public Class frmClientPreferences
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Shown in lblName, passed to LockRecord as the lock description, and used to reset the
    ''' group's cached defaults after a save.
    ''' </summary>
    Dim _sGroupName As String = ""
    ''' <summary>
    ''' Key for the field query, the stored-value query and the record lock; a value of zero or less
    ''' skips loading, so the panel stays empty and no lock is taken.
    ''' </summary>
    Private _lGroupNameID As Long
    Private _eMode As LANTAVIA.Enums.enumFormOpeningMode
    Private _typClientPreferences As New cls_ClientPreferences
    ''' <summary>
    ''' One tooltip shared by every description label; each row registers its own text on it.
    ''' </summary>
    Dim _ttpDisplayNotes As New ToolTip
    ''' <summary>
    ''' Read from the parameter table on Load; every CheckLock, LockRecord and UnLockRecord call
    ''' uses it together with the group ID.
    ''' </summary>
    Private _lLockTypeID As Long
    ''' <summary>
    ''' True only after LockRecord succeeds, so closing never releases a lock held by another user.
    ''' </summary>
    Private _bHaveLocked As Boolean
    ''' <summary>
    ''' These six fields hold the controls of the row being built; each loop pass overwrites them,
    ''' so afterwards they point at the last row only.
    ''' </summary>
    Private _lblDisplay As Label
    Private _txtTextBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Private _btnBrowse As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Private _chkHide As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Private _chkMandatory As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Private _lblNotes As Label
    ''' <summary>
    ''' Cleared and rebuilt on every LoadDataToForm, one entry per stored row for the group,
    ''' including rows that have no matching control.
    ''' </summary>
    Public glCurrentValues As New List(Of cls_ClientPreferences)
    ''' <summary>
    ''' A field Code to highlight; it must be set before the form loads, because rows are compared
    ''' against it while they are generated.
    ''' </summary>
    Public SelectedClientPref As String = ""
    ''' <summary>
    ''' Set only when a generated row's Code equals SelectedClientPref; Load scrolls this label into
    ''' view.
    ''' </summary>
    Private _SelectedLabel As Label
    ''' <summary>
    ''' The connection is used by every error handler in the form, so it must not be Nothing.
    ''' </summary>
    Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' This call is required by the designer.

        _typConnection = typConnection
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Must be set before the form is shown, since Load reads _eMode; only Edit causes data to be
    ''' loaded.
    ''' </summary>
    Property Mode() As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal value As LANTAVIA.Enums.enumFormOpeningMode)
            _eMode = value
            ' Any other enum value leaves the form's name and caption unchanged.
            Select Case _eMode
                Case LANTAVIA.Enums.enumFormOpeningMode.View
                    Me.Name = "frmClientPreferences_View"
                    Me.Text = "Client Preferences - View"
                Case LANTAVIA.Enums.enumFormOpeningMode.Edit
                    Me.Name = "frmClientPreferences_Edit"
                    Me.Text = "Client Preferences - Edit"
                Case LANTAVIA.Enums.enumFormOpeningMode.Entry
                    Me.Name = "frmClientPreferences_Entry"
                    Me.Text = "Client Preferences - Entry"
            End Select
        End Set
    End Property

    Property GroupNameID() As Long
        Get
            Return _lGroupNameID
        End Get
        Set(ByVal value As Long)
            _lGroupNameID = value
        End Set
    End Property

    Property GroupName() As String
        Get
            Return _sGroupName
        End Get
        Set(ByVal value As String)
            _sGroupName = value
        End Set
    End Property
    Private Sub frmClientPreferences_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            lblName.Text = _sGroupName
            ' Looks up the numeric lock type for client preferences; it must be read before
            ' LoadDataToForm, which locks with it.
            _lLockTypeID = clsParamVar.GetID(_typConnection, "RECORD_LOCK_TYPE", LANTAVIA.Enums.eRecordLockType.ClientPreferences, LANTAVIA.Enums.ReturnTypes.NumField1, False)
            ' Both conditions must hold; otherwise no rows are built and no lock is attempted.
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.Edit And _lGroupNameID > 0 Then
                LoadClientPreferences()
            End If
            pnlControls.Select()
            ' Stays Nothing when no Code matched SelectedClientPref or when nothing was loaded.
            If _SelectedLabel IsNot Nothing Then
                pnlControls.ScrollControlIntoView(_SelectedLabel)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub frmClientPreferences_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If _bHaveLocked Then
                ' Releases only the lock this instance acquired in LoadDataToForm.
                clsRecordLock.UnLockRecord(_lLockTypeID, _lGroupNameID, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Stacks one row per field vertically in pnlControls: description label, value textbox, browse
    ''' button, Hide and Mandatory checkboxes, notes label, and a backing panel. lDisplayTop grows
    ''' by each backing panel's height. For the first row, the label sits at top 1, the other
    ''' controls at 6, and the backing panel at 0 with a height of the tallest control plus 2, which
    ''' is 30 when the 28-pixel label is tallest, so the next row starts at 30.
    ''' </summary>
    Private Sub GenerateDynamicFields(ByVal dtsDataset As DataSet)
        Try
            Dim lDisplayTop As Long = 0
            Dim sDescription As String = ""
            Dim sDataType As String = ""
            Dim sLookupType As String = ""
            Dim sTooltipText As String
            Dim i As Integer
            Dim typParam As LANTAVIA.Entities.cls_Param
            Dim lMaxRight As Integer = 0
            For Each drwData As DataRow In dtsDataset.Tables(0).Rows
                Dim clrBackColour As Color
                ' i starts at zero, so row 0 is transparent, row 1 light grey, and so on
                ' alternately.
                If i Mod 2 <> 0 Then
                    clrBackColour = Color.FromArgb(251, 251, 251)
                Else
                    clrBackColour = Color.Transparent
                End If
                sDescription = drwData("Code").ToString
                ' The selected row's colour replaces the stripe for every control in that row.
                If sDescription = SelectedClientPref Then
                    clrBackColour = Color.DodgerBlue
                End If
                _lblDisplay = New Label
                With _lblDisplay
                    .Left = 0
                    .TextAlign = ContentAlignment.MiddleRight
                    .Top = lDisplayTop + 1
                    .Width = 200
                    .Height = 28
                    If sDescription = SelectedClientPref Then
                        _SelectedLabel = _lblDisplay
                    End If
                    ' The ampersand is doubled so the Label shows it literally instead of treating
                    ' it as a mnemonic marker.
                    _lblDisplay.Text = drwData("Description").ToString.Replace("&", "&&")
                    ' The parameter ID is kept here; a mouse down copies it to the details menu
                    ' item.
                    _lblDisplay.Tag = drwData("ID")
                    AddHandler _lblDisplay.MouseDown, AddressOf lblDisplay_MouseDown
                    _lblDisplay.BackColor = clrBackColour
                    pnlControls.Controls.Add(_lblDisplay)
                End With
                _ttpDisplayNotes.AutoPopDelay = 100000
                _ttpDisplayNotes.InitialDelay = 1
                ' A missing stored value arrives as 1900-01-01 from the query's ISNULL, which
                ' GetTooltipText uses to omit the value-update line.
                sTooltipText = GetTooltipText(drwData("Code").ToString, drwData("TextField2").ToString, drwData("UserID").ToString, drwData("LastUpdated"), drwData("ClientPrefLastUpdated"))
                _ttpDisplayNotes.SetToolTip(_lblDisplay, sTooltipText)

                _txtTextBox = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                With _txtTextBox
                    ' LoadDataToForm and btnBrowse_Click find the textbox through this Code-based
                    ' name, so it must stay in step with the prefixes they use.
                    .Name = "txtDefault_" & sDescription
                    .CentralHandler = _typConnection.chlHandler
                    .Left = _lblDisplay.Left + _lblDisplay.Width + 10
                    .Top = lDisplayTop + 6
                    .Height = 20
                    .Tag = "DEFAULT_" & sDescription
                    .Width = 180
                    sDataType = drwData("TextField1").ToString
                    ' A positive Numfield2 names a reference table; its TextField5 becomes the
                    ' lookup menu, and its ID is stored in the search condition that
                    ' LoadDataToForm reads back.
                    If Val(drwData("Numfield2").ToString) > 0 Then
                        typParam = _typConnection.prmParameters.GetParamClass("REFERENCE_TABLE", Val(drwData("Numfield2").ToString))
                        sLookupType = typParam.TextField5
                        _txtTextBox.SearchCondition("%REFERENCE_TABLE_ID%") = typParam.ID
                    Else
                        sLookupType = ""
                    End If
                    ' When the reference table has no TextField5, or there is no reference table,
                    ' the field's TextField1 is used as the parameter name instead.
                    If sLookupType <> "" Then
                        _txtTextBox.MenuName = sLookupType
                    Else
                        _txtTextBox.ParamName = sDataType
                    End If
                    pnlControls.Controls.Add(_txtTextBox)
                End With

                _btnBrowse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
                With _btnBrowse
                    .Left = _txtTextBox.Left + _txtTextBox.Width + 3
                    .Top = lDisplayTop + 6
                    .Width = 24
                    .Height = 20
                    .Text = "..."
                    ' btnBrowse_Click drops this seven-character prefix to recover the Code.
                    .Tag = "BROWSE_" & sDescription
                End With
                AddHandler _btnBrowse.Click, AddressOf btnBrowse_Click
                pnlControls.Controls.Add(_btnBrowse)

                _chkHide = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                With _chkHide
                    .Name = "chkHide_" & sDescription
                    .Left = _btnBrowse.Left + _btnBrowse.Width + 10
                    .Top = lDisplayTop + 6
                    .Text = "Hide"
                    .TextAlign = ContentAlignment.MiddleLeft
                    .CheckAlign = ContentAlignment.MiddleLeft
                    .Width = 110
                    .Height = 20
                    .Tag = "HIDE_" & sDescription
                End With
                _chkHide.Tag = "HIDE_" & drwData("Code").ToString
                ' A non-empty TextField3 replaces the default Hide caption.
                If drwData("TextField3").ToString <> "" Then
                    _chkHide.Text = drwData("TextField3").ToString.Replace("&", "&&")
                End If

                _chkHide.BackColor = clrBackColour
                ' FlagField2 set to Yes hides the Hide checkbox for this field; FlagField3 does
                ' the same for Mandatory below.
                If drwData("FlagField2") = LANTAVIA.Enums.YesNoType.Yes Then
                    _chkHide.Visible = False
                End If
                pnlControls.Controls.Add(_chkHide)

                _chkMandatory = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                With _chkMandatory
                    .Name = "chkMandatory_" & sDescription
                    .Left = _chkHide.Left + _chkHide.Width + 10
                    .Top = lDisplayTop + 6
                    .Text = "Mandatory"
                    .TextAlign = ContentAlignment.MiddleLeft
                    .CheckAlign = ContentAlignment.MiddleLeft
                    .Width = 110
                    .Height = 20
                    .Tag = "MANDATORY_" & sDescription
                End With
                ' A non-empty TextField4 replaces the default Mandatory caption.
                If drwData("TextField4").ToString <> "" Then
                    _chkMandatory.Text = drwData("TextField4").ToString.Replace("&", "&&")
                End If

                _chkMandatory.BackColor = clrBackColour
                If drwData("FlagField3") = LANTAVIA.Enums.YesNoType.Yes Then
                    _chkMandatory.Visible = False
                End If
                pnlControls.Controls.Add(_chkMandatory)

                ' The notes label auto-sizes between 200 and 540 pixels wide and 26 and 200 high,
                ' so long notes wrap and can make the row taller than 30.
                _lblNotes = New Label
                With _lblNotes
                    .Left = _chkMandatory.Left + _chkMandatory.Width + 10
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Top = lDisplayTop + 2
                    .AutoSize = True
                    .MaximumSize = New Size(540, 200)
                    .MinimumSize = New Size(200, 26)
                End With
                _lblNotes.Text = drwData("TextField2").ToString.Replace("&", "&&")
                _lblNotes.BackColor = clrBackColour
                pnlControls.Controls.Add(_lblNotes)

                ' Spans from the left edge to the notes label's right edge; SendToBack places it
                ' behind the row's controls, which are its siblings in pnlControls.
                Dim pnlOuter As New Panel
                With pnlOuter
                    .Top = _lblDisplay.Top - 1
                    .Left = 0
                    .Width = _lblNotes.Right
                    Dim iMaxHeight As Integer = _lblDisplay.Height
                    If _chkHide.Height > iMaxHeight Then
                        iMaxHeight = _chkHide.Height
                    End If
                    If _chkMandatory.Height > iMaxHeight Then
                        iMaxHeight = _chkMandatory.Height
                    End If
                    If _lblNotes.Height > iMaxHeight Then
                        iMaxHeight = _lblNotes.Height
                    End If
                    .Height = iMaxHeight + 2

                    If sDescription = SelectedClientPref Then
                        .BackColor = Color.DodgerBlue
                    Else
                        .BackColor = clrBackColour
                    End If

                    pnlControls.Controls.Add(pnlOuter)
                    pnlOuter.SendToBack()
                    pnlOuter.Name = "pnlOuter"
                End With

                ' Inset by one pixel on each side inside the backing panel, in the row colour.
                Dim pnlInner As New Panel
                With pnlInner
                    .Top = 1
                    .Left = 1
                    .Width = pnlOuter.Width - 2
                    .Height = pnlOuter.Height - 2
                    .BackColor = clrBackColour
                    pnlOuter.Controls.Add(pnlInner)
                    pnlInner.Name = "pnlInner"
                End With
                ' Tracks the widest row so that all rows can be given the same width afterwards.
                If pnlOuter.Right > lMaxRight Then
                    lMaxRight = pnlOuter.Right
                End If
                lDisplayTop += pnlOuter.Height
                i += 1
            Next
            Dim clrBG As Color
            ' Widens every Panel directly inside pnlControls to the widest row plus 2, and each
            ' inner panel to 2 less. With rows ending at 900 and 1100, every outer panel becomes
            ' 1102 wide and every inner panel 1100, so the stripes line up.
            For Each ctl As Control In pnlControls.Controls
                If TypeOf ctl Is Panel Then
                    ctl.Width = lMaxRight + 2
                    For Each ctl2 As Control In ctl.Controls
                        If TypeOf ctl2 Is Panel Then
                            ctl2.Width = ctl.Width - 2
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds tooltip lines: the Code, then the description with double blank lines collapsed, then
    ''' who last updated the parameter and when, and then the value update time only when a year
    ''' after 1900 is present. With an empty description and a user ID of "0", the result is the
    ''' Code, a line break, and "Param updated on" followed by the date. If an exception occurs, the
    ''' text built so far is returned.
    ''' </summary>
    Public Function GetTooltipText(ByVal sCode As String, ByVal sDesc As String, ByVal sUserID As String, ByVal dtParamLastUpdated As DateTime, ByRef dtClientPrefLastUpdated As DateTime) As String
        Dim sRet As String = String.Empty
        Try
            Dim sUpdatorName As String = ""
            sRet = sCode
            sRet &= vbCrLf
            If sDesc <> "" Then
                sRet &= sDesc.Replace(vbCrLf & vbCrLf, vbCrLf)
                sRet &= vbCrLf
            End If
            ' Val gives 0 for empty or non-numeric IDs, so no user name lookup happens and only
            ' the date is shown.
            If Val(sUserID) > 0 Then
                sUpdatorName = clsCommonFunctions.GetUserNameText(sUserID, _typConnection)
                If sUpdatorName <> "" Then
                    sRet &= "Param updated by " & sUpdatorName & " on "
                    sRet &= dtParamLastUpdated.ToString
                Else
                    sRet &= "Param updated on " & dtParamLastUpdated.ToString
                End If
            Else
                sRet &= "Param updated on " & dtParamLastUpdated.ToString
            End If
            ' The query's 19000101 default means fields with no stored value skip this line.
            If dtClientPrefLastUpdated.Year > 1900 Then
                sRet &= vbCrLf
                sRet &= "Value updated on " & dtClientPrefLastUpdated.ToString
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRet
    End Function
    ''' <summary>
    ''' Selects the active CLIENT_PREFERENCES_FIELDS parameters whose Numfield1 is this group,
    ''' ordered by Description so the rows appear alphabetically. A left join adds the stored
    ''' value's LastUpdated, defaulting to 19000101 when no stored value matches the Code.
    ''' </summary>
    Private Sub LoadClientPreferences()
        Try
            Dim dtsFields As DataSet
            Dim strSQL As String = ""
            strSQL = "SELECT [PARAM].* "
            strSQL &= " ,ISNULL(CP.LastUpdated,'19000101') AS ClientPrefLastUpdated "
            strSQL &= " FROM [PARAM] "
            strSQL &= " LEFT JOIN [ClientPreferences] CP "
            strSQL &= "    ON CP.FieldName = [PARAM].Code AND [PARAM].[PARAM] = " & _typConnection.dbcConnector.Str2SQL("CLIENT_PREFERENCES_FIELDS")
            strSQL &= " WHERE [PARAM].[PARAM] = " & _typConnection.dbcConnector.Str2SQL("CLIENT_PREFERENCES_FIELDS")
            strSQL &= " AND [PARAM].[Numfield1] = " & _lGroupNameID & " AND [PARAM].[Active] = 1  "
            strSQL &= " ORDER BY [PARAM].[Description] "
            dtsFields = _typConnection.dbcConnector.GetDataSet(strSQL)
            ' An empty result builds no rows, but LoadDataToForm still runs and still takes the
            ' lock.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    GenerateDynamicFields(dtsFields)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            LoadDataToForm()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the generated controls from the group's stored rows, rebuilds glCurrentValues, shows
    ''' the last-updated date, and takes the lock unless bDoNotLock is True.
    ''' </summary>
    Private Sub LoadDataToForm(Optional bDoNotLock As Boolean = False)
        Try
            Dim strSQL As String = ""
            Dim dtsClientPref As DataSet
            Dim oControl As Control
            Dim dtLastUpdated As DateTime
            strSQL = clsClientPreferences.GetSQL_ClientPreferences(_typConnection, " WHERE [GroupNameID] = " & _lGroupNameID, True, False)
            dtsClientPref = _typConnection.dbcConnector.GetDataSet(strSQL)
            glCurrentValues.Clear()
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsClientPref)
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    With dtsClientPref.Tables(0)
                        For i = 0 To .Rows.Count - 1
                            Dim typValue As cls_ClientPreferences = clsClientPreferences.Populate_ClientPreferences(dtsClientPref, _typConnection, i)
                            glCurrentValues.Add(typValue)
                            ' Rows whose FieldName has no generated control stay in
                            ' glCurrentValues but are not displayed.
                            oControl = clsCommonFunctions.GetControlByName("txtDefault_" & .Rows(i)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(oControl) Then
                                Dim txtName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                                txtName = oControl
                                ' The textbox text is resolved from the stored ID in one of three
                                ' ways: through the parameter name, through the lookup table ID
                                ' stored during generation, or, with neither, by showing the raw
                                ' ID, where zero shows nothing.
                                txtName.ID = Val(.Rows(i)("DefaultID").ToString)
                                If txtName.ParamName <> "" Then
                                    txtName.PopulateDetails(0)
                                ElseIf txtName.MenuName <> "" Then
                                    Dim lLookupTableID As Long = CLng(txtName.SearchCondition("%REFERENCE_TABLE_ID%"))
                                    _typConnection.prmParameters.GetNonParamDetails(lLookupTableID, txtName)
                                Else
                                    If txtName.ID <> 0 Then
                                        txtName.Text = CStr(txtName.ID)
                                    End If
                                End If
                                ' An ID that resolved to no text is marked salmon; the ID_Changed
                                ' handler restores the normal colour once text appears.
                                If txtName.ID > 0 And txtName.Text = "" Then
                                    txtName.BackColor = Color.Salmon
                                    AddHandler txtName.ID_Changed, AddressOf txtTextbox_ID_Changed
                                End If
                            End If
                            oControl = clsCommonFunctions.GetControlByName("chkHide_" & .Rows(i)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(oControl) Then
                                Dim txtName As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                                txtName = oControl
                                ' A box is checked only when the stored value is exactly 1; empty
                                ' or other values leave it unchecked.
                                txtName.Checked = Val(.Rows(i)("Hide").ToString) = 1
                            End If
                            oControl = clsCommonFunctions.GetControlByName("chkMandatory_" & .Rows(i)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(oControl) Then
                                Dim txtName As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                                txtName = oControl
                                txtName.Checked = Val(.Rows(i)("Mandatory").ToString) = 1
                            End If
                            ' Ends with the LastUpdated of the last non-null row in result order,
                            ' not the latest date; if all are null, it keeps the DateTime default.
                            If Not IsDBNull(.Rows(i)("LastUpdated")) Then
                                dtLastUpdated = CDate(.Rows(i)("LastUpdated"))
                            End If
                        Next
                    End With
                    ' The label's Tag supplies the date format.
                    lblLastUpdatedDate.Text = _typConnection.mlpProcessor.FormatDate(dtLastUpdated, lblLastUpdatedDate.Tag)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            Dim sLockingUser As String = ""
            ' After a save, True is passed so the lock already held is kept rather than requested
            ' again.
            If Not bDoNotLock Then
                ' Any result other than False_ (locked elsewhere or an error) shows the locking
                ' user and makes the whole form read-only.
                If clsRecordLock.CheckLock(_lLockTypeID, _lGroupNameID, False, _typConnection, sLockingUser, "", 0) <> LANTAVIA.Enums.TrueFalseErrorType.False_ Then
                    _typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sLockingUser)
                    clsCommonFunctions.ChangeReadonlyForm(Me, True, _typConnection)
                Else
                    ' A failed lock also makes the form read-only, and _bHaveLocked stays False so
                    ' closing does not unlock.
                    _bHaveLocked = clsRecordLock.LockRecord(_lLockTypeID, _lGroupNameID, _typConnection, _sGroupName)
                    If Not _bHaveLocked Then
                        clsCommonFunctions.ChangeReadonlyForm(Me, True, _typConnection)
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            ' Nothing is saved unless CheckLock returns True_; every other result shows the
            ' not-locked message.
            If clsRecordLock.CheckLock(_lLockTypeID, _lGroupNameID, True, _typConnection, "", "", 0) <> LANTAVIA.Enums.TrueFalseErrorType.True_ Then
                _typConnection.chlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' The form itself is passed to the save routine; on success, the group's cached
            ' defaults are reset and the values reloaded so glCurrentValues and colours match what
            ' was saved.
            If clsClientPreferences.SaveClientPreferences(Me, _typConnection) Then
                clsDefaultValueVar.ResetGroup(_typConnection, _sGroupName)
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                LoadDataToForm(True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try
            ' Closing raises FormClosed, which releases the lock if this form holds one.
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        Try
            ' Mid from position 8 strips "BROWSE_", for example "BROWSE_ABC" gives "ABC" and so
            ' the textbox "txtDefault_ABC".
            Dim sDescription As String = Mid(DirectCast(sender, LANTAVIA_DX_Controls.LANTAVIA_DX_Button).Tag, 8)
            Dim oControl As Control = clsCommonFunctions.GetControlByName("txtDefault_" & sDescription, pnlControls, _typConnection)
            If Not IsNothing(oControl) Then
                Dim txtName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                txtName = oControl
                txtName.LookupCode(True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub pnlControls_MouseEnter(sender As Object, e As EventArgs) Handles pnlControls.MouseEnter
        Try
            ' Moves focus to the panel whenever the mouse enters it, as Load also does.
            pnlControls.Select()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub lblDisplay_MouseDown(sender As Object, e As MouseEventArgs)
        Try

            ' Any mouse button on a description label opens the options menu at the cursor,
            ' carrying that row's parameter ID on the menu item's Tag.
            mnuShowDetails.Tag = sender.tag
            cmsClientPrefOptions.Show(Control.MousePosition)
        Catch excep As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mnuShowDetails_Click(sender As Object, e As EventArgs) Handles mnuShowDetails.Click
        Try
            Dim strMessage As String = ""
            Dim typParam As LANTAVIA.Entities.cls_Param
            ' The sender here is the menu item, whose Tag was set by lblDisplay_MouseDown.
            typParam = _typConnection.prmParameters.GetParamClass("CLIENT_PREFERENCES_FIELDS", sender.tag)
            ' The fields are passed in a fixed order into the frmClientPreferences_1 message
            ' template, so the order must match that template's placeholders.
            strMessage = _typConnection.chlHandler.GetMLMessage("frmClientPreferences_1", {"CLIENT_PREFERENCES_FIELDS",
                                                                    typParam.Code, typParam.DateField1, typParam.DateField2, typParam.Description, typParam.FlagField1, typParam.FlagField2,
                                                                    typParam.FlagField3, typParam.FlagField4, typParam.FlagField5, typParam.ID, typParam.IsModified, typParam.LastUpdated,
                                                                    typParam.NumField1, typParam.NumField2, typParam.NumField3, typParam.NumField4, typParam.NumField5, typParam.NumField6,
                                                                    typParam.NumField7, typParam.NumField8, typParam.NumField9, typParam.NumField10, typParam.RowBackColour, typParam.TextField1,
                                                                    typParam.TextField2, typParam.TextField3, typParam.TextField4, typParam.TextField5, typParam.NumField11, typParam.NumField12,
                                                                    typParam.NumField13})
            typParam = Nothing
            Dim frmInfo As New frmClientPreferencesDetailsPopup
            frmInfo.txtMessage.Text = strMessage
            ' The popup is modal and is disposed as soon as it closes.
            frmInfo.ShowDialog()
            frmInfo.Dispose()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Subscribed only for textboxes marked salmon; the colour is restored only once text is
    ''' present, so an ID change that leaves the text empty keeps the salmon colour.
    ''' </summary>
    Private Sub txtTextbox_ID_Changed(sender As Object, e As EventArgs)
        Try
            If DirectCast(sender, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).Text <> "" Then
                DirectCast(sender, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).BackColor = Color.FromKnownColor(KnownColor.Window)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
