' Switches WinForms and DevExpress editors between editable and read-only display, and checks
' field contents before data is accepted. Simple editors are handed to ChangeReadOnlyObject or
' ChangeReadonlyTextbox. Combo and date controls paired with a text box work differently: the text
' box is moved over the control, the two swap visibility, and the text box shows the value as
' read-only text. Colours come from clsSystemColour; the returned colour is used as the back
' colour and the colour filled through the second argument as the fore colour. Each validator
' shows a multilingual message by resource key, moves focus to the failing control and returns
' False; any exception goes to Err_Handler, and the functions then return False.
Imports System.Reflection
Imports System.ComponentModel
Imports AdvancedTextBox
Imports System.Reflection.PortableExecutable
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DevExpress.Utils.DPI
Imports LANTAVIA_DX_Controls
Imports DevExpress.XtraReports.UI
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting
Imports DevExpress.Export.Xl

Partial Public Class clsCommonFunctions


#Region "Memobox Handlers"
    ''' <summary>
    ''' The browse button is checked for Nothing because the memo box may not have one; it is
    ''' disabled while read-only so no value can be picked, and the text part is then handled like
    ''' any other text box.
    ''' </summary>
    Public Shared Sub ChangeReadonlyMemobox_Advanced(txtText As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox_Advanced, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            If txtText.BrowseButton IsNot Nothing Then
                txtText.BrowseButton.Enabled = Not bMakeReadonly
            End If
            ChangeReadonlyTextbox(txtText, bMakeReadonly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Combobox Handlers"
    ''' <summary>
    ''' These two overloads only differ by control type, so a caller with either a DevExpress
    ''' ComboBoxEdit or a WinForms ComboBox reaches the shared ChangeReadOnlyObject logic.
    ''' </summary>
    Public Shared Sub ChangeReadonlyComboBox(cmbCombo As DevExpress.XtraEditors.ComboBoxEdit, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            ChangeReadOnlyObject(cmbCombo, bMakeReadonly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub ChangeReadonlyComboBox(cmbCombo As ComboBox, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            ChangeReadOnlyObject(cmbCombo, bMakeReadonly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Instead of locking the combo, this overlays the paired text box on the combo's top, left and
    ''' width and toggles which one is visible, so the read-only view shows plain text where the
    ''' drop-down was.
    ''' </summary>
    Public Shared Sub ChangeReadonlyComboBox(cmbCombo As ComboBox, txtTextbox As TextBox, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            txtTextbox.Top = cmbCombo.Top
            txtTextbox.Left = cmbCombo.Left
            txtTextbox.Width = cmbCombo.Width
            ' The overlay text box is always made read-only, whatever bMakeReadonly is, because it
            ' only ever displays the combo's value.
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            cmbCombo.Visible = Not bMakeReadonly
            txtTextbox.Visible = bMakeReadonly
            ' Text is copied only when the combo is hidden and has text. For example, making
            ' read-only with "Red" selected shows "Red"; with an empty combo the text box keeps
            ' whatever it showed before, and switching back to editable leaves its text untouched.
            If cmbCombo.Visible = False And cmbCombo.Text <> "" Then
                txtTextbox.Text = cmbCombo.Text
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same overlay and visibility swap as the WinForms overload, for the LANTAVIA DevExpress combo
    ''' and text box pair.
    ''' </summary>
    Public Shared Sub ChangeReadonlyComboBox(cmbCombo As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, txtTextbox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            txtTextbox.Top = cmbCombo.Top
            txtTextbox.Left = cmbCombo.Left
            txtTextbox.Width = cmbCombo.Width
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            cmbCombo.Visible = Not bMakeReadonly
            txtTextbox.Visible = bMakeReadonly
            If cmbCombo.Visible = False And cmbCombo.Text <> "" Then
                txtTextbox.Text = cmbCombo.Text
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "DateEdit Handlers"
    Public Shared Sub ChangeReadonlyDateEdit(dedDateControl As DevExpress.XtraEditors.DateEdit, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            ChangeReadOnlyObject(dedDateControl, bMakeReadonly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "DatePicker Handlers"
    Public Shared Sub ChangeReadonlyDatePicker(dtpDate As DateTimePicker, txtTextbox As TextBox, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try

            ' The text box is locked first so it is read-only even if one of the early exits below
            ' is taken.
            If bMakeReadonly And txtTextbox.ReadOnly = False Then
                ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            End If

            ' When IsControlVisible reports the picker as hidden while switching to read-only, no
            ' swap is done, so the text box is not repositioned or shown.
            If IsControlVisible(dtpDate, typConnection) = False And bMakeReadonly Then
                Exit Sub
            End If

            ' Likewise, when switching back to editable and the text box is not visible, the
            ' picker is left as it is.
            If IsControlVisible(txtTextbox, typConnection) = False And bMakeReadonly = False Then
                Exit Sub
            End If

            txtTextbox.Top = dtpDate.Top
            txtTextbox.Left = dtpDate.Left
            txtTextbox.Width = dtpDate.Width
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            dtpDate.Visible = Not bMakeReadonly
            txtTextbox.Visible = bMakeReadonly
            ' Giving the text box the picker's tab index puts it in the same place in the tab
            ' order while it stands in for the picker.
            txtTextbox.TabIndex = dtpDate.TabIndex

            ' Tag is used as the format string passed to FormatDate; with no Tag the text box text
            ' is not refreshed at all.
            If dtpDate.Tag IsNot Nothing Then
                ' With a check box shown, a checked picker gives the formatted date and an
                ' unchecked one gives an empty text, so an unset optional date reads as blank
                ' rather than as the picker's default value.
                If dtpDate.ShowCheckBox And dtpDate.Checked Then
                    txtTextbox.Text = typConnection.mlpProcessor.FormatDate(dtpDate.Value, CStr(dtpDate.Tag))
                ElseIf dtpDate.ShowCheckBox Then
                    txtTextbox.Text = ""
                End If
                ' Without a check box the value is always formatted, since the picker then always
                ' holds a date.
                If dtpDate.ShowCheckBox = False Then txtTextbox.Text = typConnection.mlpProcessor.FormatDate(dtpDate.Value, CStr(dtpDate.Tag))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the WinForms version, the DevExpress date edit is also locked and recoloured before
    ''' the visibility checks, so its read-only state and colours are set even when an early exit
    ''' skips the overlay.
    ''' </summary>
    Public Shared Sub ChangeReadonlyDatePicker(dedtDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit, txtTextbox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try

            If bMakeReadonly And txtTextbox.ReadOnly = False Then
                ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            End If

            dedtDate.Properties.ReadOnly = bMakeReadonly

            Dim clFreeColour As Color
            If bMakeReadonly Then
                dedtDate.BackColor = clsSystemColour.GetReadonlyColour(typConnection, clFreeColour)
                dedtDate.ForeColor = clFreeColour
            Else
                'Enable the object
                dedtDate.BackColor = clsSystemColour.GetEditableColour(typConnection, clFreeColour)
                dedtDate.ForeColor = clFreeColour
            End If

            If IsControlVisible(dedtDate, typConnection) = False And bMakeReadonly Then
                Exit Sub
            End If

            If IsControlVisible(txtTextbox, typConnection) = False And bMakeReadonly = False Then
                Exit Sub
            End If

            txtTextbox.Top = dedtDate.Top
            txtTextbox.Left = dedtDate.Left
            txtTextbox.Width = dedtDate.Width
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            dedtDate.Visible = Not bMakeReadonly
            txtTextbox.Visible = bMakeReadonly
            txtTextbox.TabIndex = dedtDate.TabIndex

            If dedtDate.Tag IsNot Nothing Then
                ' The DateTime property is formatted with no check-box handling, so the displayed
                ' text always comes from the editor's current date.
                txtTextbox.Text = typConnection.mlpProcessor.FormatDate(dedtDate.DateTime, CStr(dedtDate.Tag))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' TimeEdit variant of the same sequence: lock and recolour first, then exit early or overlay
    ''' and swap visibility.
    ''' </summary>
    Public Shared Sub ChangeReadonlyDatePicker(dedtDate As LANTAVIA_DX_Controls.LANTAVIA_DX_TimeEdit, txtTextbox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try

            If bMakeReadonly And txtTextbox.ReadOnly = False Then
                ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            End If

            dedtDate.Properties.ReadOnly = bMakeReadonly

            Dim clFreeColour As Color
            If bMakeReadonly Then
                dedtDate.BackColor = clsSystemColour.GetReadonlyColour(typConnection, clFreeColour)
                dedtDate.ForeColor = clFreeColour
            Else
                'Enable the object
                dedtDate.BackColor = clsSystemColour.GetEditableColour(typConnection, clFreeColour)
                dedtDate.ForeColor = clFreeColour
            End If

            If IsControlVisible(dedtDate, typConnection) = False And bMakeReadonly Then
                Exit Sub
            End If

            If IsControlVisible(txtTextbox, typConnection) = False And bMakeReadonly = False Then
                Exit Sub
            End If

            txtTextbox.Top = dedtDate.Top
            txtTextbox.Left = dedtDate.Left
            txtTextbox.Width = dedtDate.Width
            ChangeReadonlyTextbox(txtTextbox, True, typConnection)
            dedtDate.Visible = Not bMakeReadonly
            txtTextbox.Visible = bMakeReadonly
            txtTextbox.TabIndex = dedtDate.TabIndex

            If dedtDate.Tag IsNot Nothing Then
                ' Value is converted with CDate; Nothing converts to the default Date, and a value
                ' that cannot be converted throws and is reported through Err_Handler.
                txtTextbox.Text = typConnection.mlpProcessor.FormatDate(CDate(dedtDate.Value), CStr(dedtDate.Tag))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "TreeList Handlers"
    ''' <summary>
    ''' Only the tree list's empty-area appearance is recoloured; clFreeColour receives the returned
    ''' colour and is used as the back colour, while clBackColour is used as the fore colour.
    ''' </summary>
    Public Shared Sub ChangeReadonlyTreeList(tlTreeList As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList, bMakeReadonly As Boolean, typConnection As IConnectionVars)
        Try
            Dim clFreeColour As Color
            Dim clBackColour As Color

            If bMakeReadonly Then
                clFreeColour = clsSystemColour.GetReadonlyColour(typConnection, clBackColour)
            Else
                clFreeColour = clsSystemColour.GetEditableColour(typConnection, clBackColour)
            End If

            With tlTreeList
                .OptionsBehavior.ReadOnly = bMakeReadonly
                .Appearance.Empty.BackColor = clFreeColour
                .Appearance.Empty.ForeColor = clBackColour
                ' Turning TabStop off while read-only makes keyboard tabbing skip the tree list.
                .TabStop = Not bMakeReadonly
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Gridview Handlers"
    ''' <summary>
    ''' A column counts as read-only if either AllowEdit is off or its ReadOnly flag is set; a field
    ''' name not found in the view gives False, and so does an exception, which falls through to the
    ''' final Return False.
    ''' </summary>
    Public Shared Function IsColumnReadonly(gdvView As DevExpress.XtraGrid.Views.Grid.GridView, sFieldName As String, typConnection As IConnectionVars) As Boolean
        Try

            If gdvView.Columns(sFieldName) Is Nothing Then Return False
            If gdvView.Columns(sFieldName).OptionsColumn.AllowEdit = False Then Return True
            If gdvView.Columns(sFieldName).ReadOnly Then Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region "Field Validation"

    ''' <summary>
    ''' The empty check runs before the exact-match check, so with AllInvalid an empty box reports
    ''' stdEmptyInvalid and never reaches the match test. bSuppressMessage only hides the message;
    ''' focus is still moved and False still returned.
    ''' </summary>
    Public Shared Function ValidateAdvText(ByRef txtValidText As AdvancedTextBox.AdvancedTextBox, sLblText As String, iTestType As EValAdvText, typConnection As IConnectionVars, Optional bSuppressMessage As Boolean = False) As Boolean
        Try
            ' Trim makes a box holding only spaces count as empty.
            If (iTestType = EValAdvText.Invalid Or iTestType = EValAdvText.AllInvalid) AndAlso txtValidText.Text.Trim = "" Then
                If bSuppressMessage = False Then
                    typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                End If
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            ' IsExactMatch is tested only for Unmatched and AllInvalid, so with Invalid alone any
            ' non-empty text passes even if it matches no entry.
            If (iTestType = EValAdvText.Unmatched Or iTestType = EValAdvText.AllInvalid) AndAlso txtValidText.IsExactMatch = False Then
                If bSuppressMessage = False Then
                    typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, {sLblText})
                End If
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DevExpress advanced text box version, following the same two checks in the same order and
    ''' the same suppression rule.
    ''' </summary>
    Public Shared Function ValidateAdvText(ByRef txtValidText As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, sLblText As String, iTestType As EValAdvText, typConnection As IConnectionVars, Optional bSuppressMessage As Boolean = False) As Boolean
        Try
            If (iTestType = EValAdvText.Invalid Or iTestType = EValAdvText.AllInvalid) AndAlso txtValidText.Text.Trim = "" Then
                If bSuppressMessage = False Then
                    typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                End If
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            If (iTestType = EValAdvText.Unmatched Or iTestType = EValAdvText.AllInvalid) AndAlso txtValidText.IsExactMatch = False Then
                If bSuppressMessage = False Then
                    typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, {sLblText})
                End If
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts any Control, since only its Text is read. EnhancedInvalid is treated here exactly
    ''' like Invalid, which differs from ValidateStdText.
    ''' </summary>
    Public Shared Function ValidatePostcodeLookup(txtValidCtl As Control, sLblText As String, iTestType As eValStdText, typConnection As IConnectionVars) As Boolean
        Try
            If (iTestType = eValStdText.Invalid Or iTestType = eValStdText.EnhancedInvalid) AndAlso txtValidCtl.Text.Trim = "" Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidCtl, typConnection)
                Return False
            End If

            ' MustEmpty is the reverse rule: any non-blank text fails with stdNotEmptyInvalid.
            If iTestType = eValStdText.MustEmpty AndAlso txtValidCtl.Text.Trim <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdNotEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidCtl, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Invalid (and enValTSpecial, the text selection's, likewise) and MustEmpty are tested
    ''' here. Any other test type, including EnhancedInvalid, returns True.
    ''' </summary>
    Public Shared Function ValidateStdText(txtValidText As TextBox, sLblText As String, iTestType As eValStdText, typConnection As IConnectionVars) As Boolean
        Try
            If (iTestType = eValStdText.Invalid Or iTestType = eValStdText.enValTSpecial) AndAlso txtValidText.Text.Trim = "" Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            If iTestType = eValStdText.MustEmpty AndAlso txtValidText.Text.Trim <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdNotEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Invalid triggers the empty check in this overload, so enValTSpecial, which the WinForms
    ''' TextBox overload checks, passes here.
    ''' </summary>
    Public Shared Function ValidateStdText(txtValidText As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox, sLblText As String, iTestType As eValStdText, typConnection As IConnectionVars) As Boolean
        Try
            If iTestType = eValStdText.Invalid AndAlso txtValidText.Text.Trim = "" Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            If iTestType = eValStdText.MustEmpty AndAlso txtValidText.Text.Trim <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdNotEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Memo box version with the same rules as the DevExpress text box overload: Invalid requires
    ''' text and MustEmpty requires none.
    ''' </summary>
    Public Shared Function ValidateStdText(txtValidText As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox, sLblText As String, iTestType As eValStdText, typConnection As IConnectionVars) As Boolean
        Try
            If iTestType = eValStdText.Invalid AndAlso txtValidText.Text.Trim = "" Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            If iTestType = eValStdText.MustEmpty AndAlso txtValidText.Text.Trim <> "" Then
                typConnection.chlHandler.MLMsg_Handler("stdNotEmptyInvalid", MsgBoxStyle.Exclamation, {sLblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order: blank and optional passes; blank and required fails; non-numeric text
    ''' fails; a required value of zero fails as if empty. For example, "0" passes when optional but
    ''' gives stdEmptyInvalid when required, and "abc" gives stdNotNumeric either way.
    ''' </summary>
    Public Shared Function ValidateNumeric(txtValidText As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox, slblText As String, bIsRequired As Boolean, typConnection As clsConnectionVars) As Boolean
        Try
            ' Only an exactly empty string counts as blank here, as the text is not trimmed, so a
            ' lone space goes on to the numeric test.
            If bIsRequired = False And txtValidText.Text = "" Then
                Return True
            End If

            If txtValidText.Text = "" Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {slblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            If Not IsNumeric(txtValidText.Text) Then
                typConnection.chlHandler.MLMsg_Handler("stdNotNumeric", MsgBoxStyle.Exclamation, {slblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            ' The numeric value is read through gcmlFunction.GetValue and converted with CDbl, so
            ' "0.00" also counts as zero for a required field.
            If bIsRequired AndAlso CDbl(gcmlFunction.GetValue(txtValidText.Text, -1)) = 0 Then
                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {slblText})
                SetControlFocus(txtValidText, typConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares the two strings with Visual Basic string ordering, not by number. Equal values
    ''' pass. For example, a start of "9" and an end of "10" is reported as an invalid range,
    ''' because "9" sorts after "10".
    ''' </summary>
    Public Shared Function ValidateStringRange(sRangeStart As String, sRangeEnd As String, sFromLblText As String, sToLblText As String, typConnection As IConnectionVars) As Boolean
        Try
            'Compare the two textual fields
            If sRangeStart > sRangeEnd Then
                ' Both labels are passed so the message can name the "from" and "to" fields.
                typConnection.chlHandler.MLMsg_Handler("stdInvalidRange", MsgBoxStyle.Exclamation, {sFromLblText, sToLblText})
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


#End Region


End Class
