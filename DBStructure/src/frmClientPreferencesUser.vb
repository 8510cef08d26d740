' Builds one row of editing controls for each user-editable client preference parameter, fills the
' rows with the stored values, and holds a record lock while the form is open. In edit mode, Load
' calls LoadUserClientPreferences, which queries the parameters and passes them to
' GenerateDynamicFields to build the rows; LoadDataToForm then finds those controls by names built
' from each preference code ("txtDefault_", "chkHide_", "chkMandatory_") to set their values and
' take the lock. Save checks that the lock is still held, hands the form to clsClientPreferences
' to save, and reloads the values without locking again. Closing the form releases the lock only
' if this form acquired it.
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities

Public Class frmClientPreferencesUser
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

#Region "Class Variables"

    ''' <summary>
    ''' Connection context that supplies the error handler, database connector, parameter cache and
    ''' date formatter. It must be supplied before anything else runs, because every Catch block
    ''' reports through it.
    ''' </summary>
    Private _typConnection As Interfaces.IConnectionVars
    ''' <summary>
    ''' Opening mode. Only omEdit makes Load query and build the preference rows, so the Mode
    ''' property must be set before the form is shown.
    ''' </summary>
    Private _eMode As Enums.enumFormOpeningMode

    Private _typClientPreferences As cls_ClientPreferences = New cls_ClientPreferences
    ''' <summary>
    ''' One tooltip component is shared by every generated description label; each label gets its
    ''' own text through SetToolTip.
    ''' </summary>
    Private _ttpDisplayNotes As New ToolTip
    ''' <summary>
    ''' Lock type read from the RECORD_LOCK_TYPE parameter on Load. It is always used with record ID
    ''' 0, so the whole preference set is locked as one unit.
    ''' </summary>
    Private _lLockTypeID As Long
    ''' <summary>
    ''' Set only when LockRecord succeeds. FormClosed unlocks only when this is True, so a lock held
    ''' by another user is never released from here.
    ''' </summary>
    Private _bHaveLocked As Boolean
    ''' <summary>
    ''' Working references reused by GenerateDynamicFields for each row. After the build they point
    ''' at the last row's controls, and pnlControls owns every row's controls.
    ''' </summary>
    Private _lblDisplay As Label
    Private _txtTextBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Private _btnBrowse As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Private _chkHide As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Private _chkMandatory As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Private _lblNotes As Label

#End Region

#Region "Global Variables"
    ''' <summary>
    ''' Rebuilt on each LoadDataToForm call with one entry per row the preferences query returns. It
    ''' is cleared even when that query fails.
    ''' </summary>
    Public glCurrentValues As New List(Of cls_ClientPreferences)

    ''' <summary>
    ''' Preference code to highlight. It must be set before Load: the row whose code matches is
    ''' painted DodgerBlue and its label is remembered so Load can scroll to it.
    ''' </summary>
    Public SelectedClientPref As String = ""

    ''' <summary>
    ''' Description label of the highlighted row. It stays Nothing when no row code matches
    ''' SelectedClientPref.
    ''' </summary>
    Private _SelectedLabel As Label

#End Region

#Region "Constructors"

    ' Constructors
    Public Sub New(ByVal typConnection As Interfaces.IConnectionVars)
        ' Stored before InitializeComponent, so the connection is available to any handler that
        ' initialization might trigger.
        _typConnection = typConnection

        Call Me.InitializeComponent()
    End Sub

#End Region

#Region "Properties"

    ' Mode
    Public Property Mode() As Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal value As Enums.enumFormOpeningMode)
            ' Besides storing the mode, the setter renames the form and sets its caption. A value
            ' outside the three handled cases leaves the name and caption unchanged.
            _eMode = value
            Select Case _eMode
                Case Enums.enumFormOpeningMode.omView
                    Me.Name = "frmClientPreferencesUser_View"
                    Me.Text = "Client Preferences - View"

                Case Enums.enumFormOpeningMode.omEdit
                    Me.Name = "frmClientPreferencesUser_Edit"
                    Me.Text = "Client Preferences - Edit"

                Case Enums.enumFormOpeningMode.omEntry
                    Me.Name = "frmClientPreferencesUser_Entry"
                    Me.Text = "Client Preferences - Entry"

            End Select

        End Set
    End Property

#End Region

#Region "Form Level Procedures"

    Private Sub frmClientPreferencesUser_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try

            lblName.Text = "User Editable Client Preferences"

            ' NumField1 of the RECORD_LOCK_TYPE parameter for this form's lock type gives the ID
            ' that CheckLock, LockRecord and UnLockRecord all use.
            _lLockTypeID = clsParamVar.GetID(_typConnection, "RECORD_LOCK_TYPE", Enums.eRecordLockType.UserEditableClientPreferences, Enums.ReturnTypes.NumField1, False)

            ' View and entry modes build no rows, load no values and take no lock.
            If _eMode = Enums.enumFormOpeningMode.omEdit Then

                LoadUserClientPreferences()

            End If

            ' Gives the scrolling panel focus; pnlControls_MouseEnter does the same when the mouse
            ' moves back over it.
            pnlControls.Select()

            If _SelectedLabel IsNot Nothing Then
                pnlControls.ScrollControlIntoView(_SelectedLabel)
            End If

        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try
    End Sub

    Private Sub frmClientPreferences_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try

            ' Unlock, if locked
            If _bHaveLocked Then
                ' Record ID 0 matches the ID used by LockRecord in LoadDataToForm.
                clsRecordLock.UnLockRecord(_lLockTypeID, 0, _typConnection)
            End If

        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Sub

    ''' <summary>
    ''' Stacks one row per parameter down pnlControls. dYPos grows by each row's background panel
    ''' height, so a row with wrapped notes pushes the next row down. The row controls are siblings
    ''' inside pnlControls, not children of the row panel.
    ''' </summary>
    Private Sub GenerateDynamicFields(dtsDataset As DataSet)
        Try
            Dim dYPos As Long = 0
            Dim sCode As String = ""
            Dim sTextField As String = ""
            Dim sReferenceTable As String = ""
            Dim sTooltip As String
            Dim typParam As cls_Param
            Dim iMaxControlWidth As Integer = 0
            Dim iRowCount As Integer = 0
            For Each drw As DataRow In dtsDataset.Tables(0).Rows

                'Set background color of each control
                Dim BGround As Color
                ' Zero-based odd rows (the 2nd, 4th and so on) get a faint grey background and
                ' even rows stay transparent, which gives alternating row shading.
                If iRowCount Mod 2 <> 0 Then
                    BGround = Color.FromArgb(251, 251, 251)
                Else
                    BGround = Color.Transparent
                End If

                sCode = drw("Code").ToString()

                ' A hidden label carries the row's GroupNameID, which comes from the left join and
                ' is null when no ClientPreferences row exists. Every such label gets the same
                ' name.
                Dim lblGroupNameID As New Label
                lblGroupNameID.Name = "lblGroupNameID"
                lblGroupNameID.Visible = False
                lblGroupNameID.Text = drw("GroupNameID").ToString()
                lblGroupNameID.Tag = drw("GroupNameID").ToString()
                pnlControls.Controls.Add(lblGroupNameID)

                ' The highlighted row's colour replaces the alternating colour for the label and
                ' both checkboxes.
                If sCode = SelectedClientPref Then
                    BGround = Color.DodgerBlue
                End If

                _lblDisplay = New Label()
                With _lblDisplay
                    .Left = 0
                    .TextAlign = ContentAlignment.MiddleRight
                    .Top = dYPos + 1
                    .Width = 200
                    .Height = 28
                End With
                If sCode = SelectedClientPref Then
                    _SelectedLabel = _lblDisplay
                End If
                ' Ampersands are doubled so that the Label shows them literally instead of
                ' treating them as mnemonic markers.
                _lblDisplay.Text = drw("Description").ToString().Replace("&", "&&")
                ' The PARAM ID stored in the Tag travels through lblDisplay_MouseDown to the menu
                ' item, and mnuShowDetails_Click uses it to look the parameter up again.
                _lblDisplay.Tag = drw("ID")
                AddHandler _lblDisplay.MouseDown, AddressOf lblDisplay_MouseDown


                _lblDisplay.BackColor = BGround

                pnlControls.Controls.Add(_lblDisplay)

                _ttpDisplayNotes.AutoPopDelay = 100000
                _ttpDisplayNotes.InitialDelay = 1

                ' ClientPrefLastUpdated is 1900-01-01 when the preference has no stored row,
                ' because of ISNULL in the query. GetTooltipText then leaves out its "Value
                ' updated" line.
                sTooltip = GetTooltipText(drw("Code").ToString(), drw("TextField2").ToString(), drw("UserID").ToString(), drw("LastUpdated"), drw("ClientPrefLastUpdated"))

                _ttpDisplayNotes.SetToolTip(_lblDisplay, sTooltip)

                'Create textboxes
                _txtTextBox = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
                With _txtTextBox
                    ' This name is the key that LoadDataToForm and btnBrowse_Click use to find the
                    ' box for a code.
                    .Name = "txtDefault_" & sCode
                    .CentralHandler = _typConnection.chlHandler
                    ' Horizontal layout per row: the label covers 0–200, the textbox starts at 210
                    ' (ends at 390), the button at 393 (ends at 417), Hide at 427, Mandatory at
                    ' 547, and the notes at 667.
                    .Left = _lblDisplay.Left + _lblDisplay.Width + 10
                    .Top = dYPos + 6
                    .Height = 20
                    .Tag = "DEFAULT_" & sCode
                    .Width = 180
                End With

                sTextField = drw("TextField1").ToString()

                ' A positive Numfield2 names a REFERENCE_TABLE parameter. Its TextField5 becomes
                ' the lookup menu, and its ID is kept as a search condition that LoadDataToForm
                ' reads back to resolve the stored value.
                If Val(drw("Numfield2").ToString) > 0 Then
                    typParam = _typConnection.prmParameters.GetParamClass("REFERENCE_TABLE", Val(drw("Numfield2").ToString))
                    sReferenceTable = typParam.TextField5
                    _txtTextBox.SearchCondition("%REFERENCE_TABLE_ID%") = typParam.ID

                Else
                    sReferenceTable = ""

                End If

                ' Reference-table lookup takes precedence. If the reference table has an empty
                ' TextField5, the box falls back to looking values up in the parameter list named
                ' by TextField1.
                If sReferenceTable <> "" Then
                    _txtTextBox.MenuName = sReferenceTable
                Else
                    _txtTextBox.ParamName = sTextField
                End If
                pnlControls.Controls.Add(_txtTextBox)

                'Create Browse buttons

                _btnBrowse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button

                With _btnBrowse
                    .Left = _txtTextBox.Left + _txtTextBox.Width + 3
                    .Top = dYPos + 6
                    .Width = 24
                    .Height = 20
                    .Text = "..."
                    ' btnBrowse_Click strips the 7-character "BROWSE_" prefix from this tag to get
                    ' the code back.
                    .Tag = "BROWSE_" & sCode
                End With

                AddHandler _btnBrowse.Click, AddressOf btnBrowse_Click
                pnlControls.Controls.Add(_btnBrowse)

                'Create Hide check boxes
                _chkHide = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                With _chkHide
                    .Name = "chkHide_" & sCode
                    .Left = _btnBrowse.Left + _btnBrowse.Width + 10
                    .Top = dYPos + 6
                    .Text = "Hide"
                    .TextAlign = ContentAlignment.MiddleLeft
                    .CheckAlign = ContentAlignment.MiddleLeft
                    .Width = 110
                    .Height = 20
                    .Tag = "HIDE_" & sCode
                End With

                _chkHide.Tag = "HIDE_" & drw("Code").ToString()

                ' A non-empty TextField3 replaces the default "Hide" caption.
                If drw("TextField3").ToString() <> "" Then _chkHide.Text = drw("TextField3").ToString().Replace("&", "&&")
                _chkHide.BackColor = BGround


                ' Hide the 'hide' checkbox if necessary
                If drw("FlagField2") = Enums.YesNoType.ntYes Then
                    _chkHide.Visible = False
                End If

                pnlControls.Controls.Add(_chkHide)

                'Create Mandatory check boxes
                _chkMandatory = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
                With _chkMandatory
                    .Name = "chkMandatory_" & sCode
                    .Left = _chkHide.Left + _chkHide.Width + 10
                    .Top = dYPos + 6
                    .Text = "Mandatory"
                    .TextAlign = ContentAlignment.MiddleLeft
                    .CheckAlign = ContentAlignment.MiddleLeft
                    .Width = 110
                    .Height = 20
                    .Tag = "MANDATORY_" & sCode
                End With

                If drw("TextField4").ToString() <> "" Then _chkMandatory.Text = drw("TextField4").ToString().Replace("&", "&&")
                _chkMandatory.BackColor = BGround


                ' Hide the 'mandatory' checkbox if necessary
                If drw("FlagField3") = Enums.YesNoType.ntYes Then
                    _chkMandatory.Visible = False
                End If

                pnlControls.Controls.Add(_chkMandatory)

                'Create Reference label

                _lblNotes = New Label()
                With _lblNotes
                    .Left = _chkMandatory.Left + _chkMandatory.Width + 10
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Top = dYPos + 2
                    .AutoSize = True
                    ' The notes label sizes itself to its text: it wraps within 540 pixels and is
                    ' at least 200×26, so long notes can make the row taller than the 28-pixel
                    ' description label.
                    .MaximumSize = New Size(540, 200)
                    .MinimumSize = New Size(200, 26)
                End With
                _lblNotes.Text = drw("TextField2").ToString().Replace("&", "&&")
                _lblNotes.BackColor = BGround
                pnlControls.Controls.Add(_lblNotes)

                ' Create a panel to resize for edit
                Dim pnlPanel As New Panel
                ' The background panel starts 1 pixel above the label. Its height is the tallest
                ' row control plus 2: for example, a label of 28 and notes of 26 give 30, and
                ' notes wrapped to 60 give 62.
                pnlPanel.Top = _lblDisplay.Top - 1
                pnlPanel.Left = 0
                pnlPanel.Width = _lblNotes.Right

                Dim iMaxheight As Integer = _lblDisplay.Height
                If _chkHide.Height > iMaxheight Then iMaxheight = _chkHide.Height
                If _chkMandatory.Height > iMaxheight Then iMaxheight = _chkMandatory.Height
                If _lblNotes.Height > iMaxheight Then iMaxheight = _lblNotes.Height
                pnlPanel.Height = iMaxheight + 2
                If sCode = SelectedClientPref Then
                    pnlPanel.BackColor = Color.DodgerBlue
                Else
                    pnlPanel.BackColor = BGround
                End If
                pnlControls.Controls.Add(pnlPanel)
                ' Sent to the back so that it draws behind the row's controls, which sit in
                ' pnlControls alongside it.
                pnlPanel.SendToBack()
                pnlPanel.Name = "pnlOuter"

                ' Create a panel inside the main panel for setting border
                ' allowing for color change
                Dim pnlBorder As New Panel
                pnlBorder.Top = 1
                pnlBorder.Left = 1
                pnlBorder.Width = pnlPanel.Width - 2
                pnlBorder.Height = pnlPanel.Height - 2
                pnlBorder.BackColor = BGround
                pnlPanel.Controls.Add(pnlBorder)
                pnlBorder.Name = "pnlInner"

                ' Tracks the widest row so that all row panels can be given the same width after
                ' the loop.
                If pnlPanel.Right > iMaxControlWidth Then iMaxControlWidth = pnlPanel.Right

                dYPos = dYPos + pnlPanel.Height
                iRowCount += 1

            Next

            ' Every Panel directly inside pnlControls is widened to the widest row plus 2, and its
            ' inner panel to 2 less than that, so all rows line up.
            Dim cntControl As Control
            For Each cntControl In pnlControls.Controls
                If TypeOf cntControl Is Panel Then

                    cntControl.Width = iMaxControlWidth + 2
                    For Each pnlInnerPanel As Control In cntControl.Controls
                        If TypeOf pnlInnerPanel Is Panel Then
                            pnlInnerPanel.Width = cntControl.Width - 2
                        End If
                    Next
                End If
            Next


        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the lines in this order: the code; the description, with double line breaks reduced
    ''' to single; a parameter-update line that names the user when the name resolves; and a
    ''' value-update line only for years after 1900. If an error occurs, the text built so far is
    ''' returned.
    ''' </summary>
    Public Function GetTooltipText(ByVal sCode As String, ByVal sDesc As String, ByVal sUserID As String, ByVal dtParamLastUpdated As DateTime, ByRef dtClientPrefLastUpdated As DateTime) As String
        GetTooltipText = String.Empty

        Try
            Dim sUserName As String = ""
            GetTooltipText = sCode
            GetTooltipText = GetTooltipText & vbNewLine

            If sDesc <> "" Then
                GetTooltipText = GetTooltipText & sDesc.Replace(vbNewLine & vbNewLine, vbNewLine)
                GetTooltipText = GetTooltipText & vbNewLine
            End If

            ' User ID is in params - try discovering user name
            If Val(sUserID) > 0 Then
                sUserName = clsCommonFunctions.GetUserNameText(sUserID, _typConnection)

                If sUserName <> "" Then
                    GetTooltipText = GetTooltipText & "Param updated by " & sUserName & " on "
                    GetTooltipText = GetTooltipText & dtParamLastUpdated.ToString
                Else
                    GetTooltipText = GetTooltipText & "Param updated on " & dtParamLastUpdated.ToString
                End If
            Else
                GetTooltipText = GetTooltipText & "Param updated on " & dtParamLastUpdated.ToString

            End If

            ' Year 1900 is the ISNULL default from the query, so preferences that have never been
            ' saved show no value-update line.
            If dtClientPrefLastUpdated.Year > 1900 Then
                GetTooltipText = GetTooltipText & vbNewLine
                GetTooltipText = GetTooltipText & "Value updated on " & dtClientPrefLastUpdated.ToString
            End If

        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Function

#End Region

#Region "Load And Save"

    ''' <summary>
    ''' Queries the active CLIENT_PREFERENCES_FIELDS parameters with FlagField1 = 1, ordered by
    ''' description, each left-joined to its stored preference by FieldName = Code. Rows are built
    ''' only when the result is non-empty, but LoadDataToForm still runs after an error or an empty
    ''' result, so the lock is still attempted.
    ''' </summary>
    Private Sub LoadUserClientPreferences()
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = "SELECT [PARAM].* "
            ' The 19000101 default lets the tooltip tell a never-saved preference apart from a
            ' saved one.
            sSQL += " ,ISNULL(CP.LastUpdated,'19000101') AS ClientPrefLastUpdated, CP.GroupNameID "
            sSQL += " FROM [PARAM] "
            sSQL += " LEFT JOIN [ClientPreferences] CP "
            sSQL += "    ON CP.FieldName = [PARAM].Code AND [PARAM].[PARAM] = " & _typConnection.dbcConnector.Str2SQL("CLIENT_PREFERENCES_FIELDS")
            sSQL += " WHERE ([PARAM].[FlagField1] = 1) AND [PARAM].[PARAM] = " & _typConnection.dbcConnector.Str2SQL("CLIENT_PREFERENCES_FIELDS")
            sSQL += " AND [PARAM].[Active] = 1  "
            sSQL += " ORDER BY [PARAM].[Description] "
            dtsDataset = _typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty gives three outcomes. An empty result (tfetTrue) falls through both
            ' cases and builds no rows.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case Enums.TrueFalseErrorType.tfetErrorOccurred

                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)

                Case Enums.TrueFalseErrorType.tfetFalse

                    GenerateDynamicFields(dtsDataset)
            End Select
            LoadDataToForm()
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored values into the generated controls and, unless bDoNotLock is True, checks
    ''' for and takes the record lock. btnSave_Click passes True because the form already holds the
    ''' lock after saving.
    ''' </summary>
    Private Sub LoadDataToForm(Optional ByVal bDoNotLock As Boolean = False)
        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim cntControl As Control
            Dim lngReferenceTableID As Long
            Dim txtOutputText As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            Dim dtReturn As DateTime

            sSQL = clsClientPreferences.GetSQL_ClientPreferences(_typConnection, " WHERE [FlagField1] = 1", True, False)

            dtsDataset = _typConnection.dbcConnector.GetDataSet(sSQL)
            ' Cleared before the result is checked, so after a failed query the list stays empty.
            glCurrentValues.Clear()

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case Enums.TrueFalseErrorType.tfetErrorOccurred

                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)

                Case Enums.TrueFalseErrorType.tfetFalse
                    With dtsDataset.Tables(0)
                        For intRowCount As Integer = 0 To .Rows.Count - 1

                            'Populate the global array
                            Dim typClientPreferences As cls_ClientPreferences = clsClientPreferences.Populate_ClientPreferences(dtsDataset, _typConnection, intRowCount)
                            glCurrentValues.Add(typClientPreferences)

                            ' Stored rows that have no generated control, such as ones whose
                            ' parameter is inactive, are still added to glCurrentValues but leave
                            ' no controls to fill.
                            cntControl = clsCommonFunctions.GetControlByName("txtDefault_" & .Rows(intRowCount)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(cntControl) Then
                                txtOutputText = CType(cntControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)
                                ' DefaultID is converted with Val, so a null or non-numeric value
                                ' becomes 0.
                                txtOutputText.ID = Val(.Rows(intRowCount)("DefaultID").ToString)

                                ' Three ways to show the stored value: a parameter-list box
                                ' resolves its own details; a reference-table box uses the ID
                                ' saved as a search condition in GenerateDynamicFields; any other
                                ' box shows the raw ID.
                                If txtOutputText.ParamName <> "" Then
                                    txtOutputText.PopulateDetails(0)

                                ElseIf txtOutputText.MenuName <> "" Then
                                    lngReferenceTableID = CLng(txtOutputText.SearchCondition("%REFERENCE_TABLE_ID%"))
                                    _typConnection.prmParameters.GetNonParamDetails(lngReferenceTableID, txtOutputText)

                                Else

                                    If txtOutputText.ID <> Nothing Then txtOutputText.Text = txtOutputText.ID

                                End If

                                ' An ID with no resolved text means the stored value was not
                                ' found. The box is marked salmon and watched, so that picking a
                                ' valid value clears the mark.
                                If txtOutputText.ID > 0 And txtOutputText.Text = "" Then
                                    txtOutputText.BackColor = Color.Salmon
                                    AddHandler txtOutputText.ID_Changed, AddressOf txtTextbox_ID_Changed
                                End If

                            End If

                            cntControl = clsCommonFunctions.GetControlByName("chkHide_" & .Rows(intRowCount)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(cntControl) Then
                                ' Only a Hide value of 1 checks the box; null or any other value
                                ' leaves it unchecked.
                                CType(cntControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked = (Val(.Rows(intRowCount)("Hide").ToString) = 1)
                            End If

                            cntControl = clsCommonFunctions.GetControlByName("chkMandatory_" & .Rows(intRowCount)("FieldName").ToString, pnlControls, _typConnection)
                            If Not IsNothing(cntControl) Then
                                CType(cntControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked = (Val(.Rows(intRowCount)("Mandatory").ToString) = 1)
                            End If


                            ' After the loop, dtReturn holds the LastUpdated of the last row in
                            ' query order that has a value, or the default DateTime if none does.
                            If Not IsDBNull(.Rows(intRowCount)("LastUpdated")) Then
                                dtReturn = CDate(.Rows(intRowCount)("LastUpdated"))
                            End If

                        Next
                    End With

                    ' The date format string is taken from the label's Tag.
                    lblLastUpdatedDate.Text = _typConnection.mlpProcessor.FormatDate(dtReturn, CStr(lblLastUpdatedDate.Tag))

            End Select
            Dim sUserMessage As String = ""

            ' If another holder already has the lock, the user is warned and the form is made
            ' read-only. Otherwise this form takes the lock, and if that fails the form is also
            ' made read-only.
            If bDoNotLock = False Then
                If clsRecordLock.CheckLock(_lLockTypeID, 0, False, _typConnection, sUserMessage, "", 0) Then
                    _typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, {sUserMessage})
                    clsCommonFunctions.ChangeReadonlyForm(Me, True, _typConnection)

                Else
                    _bHaveLocked = clsRecordLock.LockRecord(_lLockTypeID, 0, _typConnection, "User Editable Client Preferences")
                    If _bHaveLocked = False Then
                        clsCommonFunctions.ChangeReadonlyForm(Me, True, _typConnection)
                    End If
                End If
            End If
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        Try
            Dim sUserMessage As String = ""
            ' Saving needs CheckLock to return tfetTrue. Any other result, including an error,
            ' stops the save with a not-locked message.
            If clsRecordLock.CheckLock(_lLockTypeID, 0, True, _typConnection, sUserMessage, "", 0) <> Enums.TrueFalseErrorType.tfetTrue Then
                _typConnection.chlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' The whole form is passed to the save routine. After a successful save the values are
            ' reloaded, and bDoNotLock is True because the lock is already held.
            If clsClientPreferences.SaveUserEditableClientPreferences(Me, _typConnection) Then
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                LoadDataToForm(True)
            End If
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)
        End Try
    End Sub

#End Region

    Private Sub btnExit_Click(sender As System.Object, e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)
        End Try
    End Sub

    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs)
        Try
            ' Mid from position 8 removes the "BROWSE_" prefix set in GenerateDynamicFields,
            ' leaving the preference code.
            Dim strFieldName As String = Mid(CType(sender, LANTAVIA_DX_Controls.LANTAVIA_DX_Button).Tag, 8)
            Dim cntControl As Control = clsCommonFunctions.GetControlByName("txtDefault_" & strFieldName, pnlControls, _typConnection)
            If Not IsNothing(cntControl) Then
                ' Opens the lookup on the matching textbox; a code with no matching box is
                ' silently ignored.
                CType(cntControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).LookupCode(True)
            End If

        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Sub

    Private Sub pnlControls_MouseEnter(sender As System.Object, e As System.EventArgs) Handles pnlControls.MouseEnter
        Try
            ' Re-selects the panel whenever the mouse enters it, matching the focus given on Load.
            pnlControls.Select()
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try
    End Sub

    Private Sub lblDisplay_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)

        Try
            ' The label's Tag (the PARAM ID) is copied to the menu item, because the context menu
            ' does not know which label opened it. The late-bound .tag access depends on Option
            ' Strict being off.
            mnuShowDetails.Tag = sender.tag
            ' Any mouse button on a description label opens the options menu at the cursor.
            cmsClientPrefOptions.Show(MousePosition)
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Sub

    Private Sub mnuShowDetails_Click(sender As System.Object, e As System.EventArgs) Handles mnuShowDetails.Click
        Try
            Dim sDetails As String = ""
            Dim typParam As cls_Param
            ' Here the sender is the menu item, whose Tag was set from the clicked label's PARAM
            ' ID.
            typParam = _typConnection.prmParameters.GetParamClass("CLIENT_PREFERENCES_FIELDS", CLng(sender.tag))
            ' Every field of the parameter is passed as an argument to the
            ' "frmClientPreferences_1" message template to build the details text.
            sDetails = _typConnection.chlHandler.GetMLMessage("frmClientPreferences_1", "CLIENT_PREFERENCES_FIELDS", typParam.Code, typParam.DateField1, typParam.DateField2, typParam.Description, typParam.FlagField1, typParam.FlagField2, typParam.FlagField3, typParam.FlagField4, typParam.FlagField5, typParam.ID, typParam.IsModified, typParam.LastUpdated, typParam.NumField1, typParam.NumField2, typParam.NumField3, typParam.NumField4, typParam.NumField5, typParam.NumField6, typParam.NumField7, typParam.NumField8, typParam.NumField9, typParam.NumField10, typParam.RowBackColour, typParam.TextField1, typParam.TextField2, typParam.TextField3, typParam.TextField4, typParam.TextField5, typParam.NumField11, typParam.NumField12, typParam.NumField13)
            typParam = Nothing

            Dim frmDetailsPopup As New frmClientPreferencesDetailsPopup
            frmDetailsPopup.txtMessage.Text = sDetails
            ' The popup is modal, so Dispose runs only after the user closes it.
            frmDetailsPopup.ShowDialog()
            frmDetailsPopup.Dispose()

        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)
        End Try
    End Sub

    Private Sub txtTextbox_ID_Changed(sender As System.Object, e As System.EventArgs)
        Try

            ' The salmon marker is cleared only once the box shows text; an ID change that leaves
            ' the text empty keeps the marker.
            If CType(sender, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).Text <> "" Then
                CType(sender, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).BackColor = SystemColors.Window
            End If
        Catch Exp As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp)

        End Try

    End Sub

End Class
