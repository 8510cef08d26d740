' Toggles a form's controls between read-only and editable, with ChangeReadOnlyObject as the entry
' point that walks the control tree depth-first. For each control it runs a name-based pass for
' standard and DevExpress editors, then an exact-type pass for LANTAVIA_DX controls, and then
' recurses into the child controls. Grids, text boxes, advanced text boxes and memo boxes are
' handed to the helper methods, which can also be called on their own. ChangeReadOnlyColumn works
' on a single grid column and is not reached from the walk. Colours come from clsSystemColour
' using the connection passed along, and every method sends its exceptions to that connection's
' chlHandler instead of rethrowing.
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Drawing
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraRichEdit
Imports System.Drawing.Printing
Imports DevExpress.XtraReports.UI
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports LANTAVIA.Enums


Partial Public Class clsCommonFunctions

#Region "Change Read Only form"

    ''' <summary>
    ''' Switches a control, and everything nested inside it, between read-only and editable.
    ''' Standard controls are matched by type name and LANTAVIA_DX controls by exact type; a control may
    ''' be touched by both passes.
    ''' </summary>
    Public Shared Sub ChangeReadOnlyObject(ByVal cControl As Control, ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)

        ' One Try covers both passes and the recursion. If setting this control fails, the whole
        ' subtree below it is skipped. A failure inside a child's own call is caught by that
        ' child's handler, so the loop carries on with the child's siblings.
        Try
            Dim wBackColour As Drawing.Color
            Dim wReadOnlyBackColour As Drawing.Color
            Dim wForeColour As Drawing.Color
            Dim wReadonlyForeColour As Drawing.Color

            ' The read-only colour pair is fetched on every call, even when editing is being
            ' switched on. The back colour is the return value, and wForeColour is passed into the
            ' same call; both are then used in the read-only branches below.
            wBackColour = clsSystemColour.GetReadonlyColour(typConnection, wForeColour)
            ' wReadOnlyBackColour and wReadonlyForeColour hold the editable colours, fetched only
            ' when bMakeReadonly is False. In read-only mode they keep their default values, but
            ' they are never read then, because every use is in an editable branch.
            If Not bMakeReadonly Then
                wReadOnlyBackColour = clsSystemColour.GetEditableColour(typConnection, wReadonlyForeColour)
            End If

            '***********************************************************************************
            'Hard Coded - assume that certain control types act in a similar manner.

            Select Case cControl.GetType().Name


                ' Matching is on the simple type name only. A derived class with another name
                ' falls to Case Else and only has its TabStop changed. These names are cast to
                ' TextBox or AdvancedTextBox, so each must derive from TextBox.
                Case "TextBox", "StdTextBox"
                    ' Standard text boxes are not coloured here. ChangeReadonlyTextbox picks its
                    ' own colour pair from bMakeReadonly.
                    ChangeReadonlyTextbox(DirectCast(cControl, TextBox), bMakeReadonly, typConnection)
                Case "AdvancedTextBox"
                    ChangeReadonlyAdvTextbox(DirectCast(cControl, AdvancedTextBox.AdvancedTextBox), bMakeReadonly, typConnection)
                Case "Button"
                    Select Case cControl.Name
                        ' btnExit is skipped as well as btnClear, so both keep whatever Enabled
                        ' state they already had, in either mode.
                        Case "btnClear", "btnExit" 'do nothing with the Clear button
                        Case Else
                            cControl.Enabled = Not bMakeReadonly
                    End Select
                ' Turning AutoCheck off stops a click from changing Checked, yet the control stays
                ' enabled and fully readable. It is left out of the tab order.
                Case "CheckBox", "StdCheckBox"
                    With DirectCast(cControl, CheckBox)
                        .AutoCheck = Not bMakeReadonly
                        .TabStop = Not bMakeReadonly
                    End With
                ' Unlike the check box, the list is disabled outright, so it can't be scrolled or
                ' selected while read-only.
                Case "CheckedListBox"
                    With CType(cControl, CheckedListBox)
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .Enabled = Not bMakeReadonly
                    End With
                Case "LANTAVIA_DX_CheckedListBox"
                    With CType(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_CheckedListBox)
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .Enabled = Not bMakeReadonly
                    End With
                Case "RadioButton", "StdRadioButton"
                    With DirectCast(cControl, RadioButton)
                        .AutoCheck = Not bMakeReadonly
                        .TabStop = Not bMakeReadonly
                    End With
                ' A plain NumericUpDown also matches the exact-type pass below, which applies the
                ' same ReadOnly flag and colours a second time. The end result is the same as one
                ' pass.
                Case "NumericUpDown"
                    With DirectCast(cControl, NumericUpDown)
                        .ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                    End With
                ' Only the grid's views are made read-only. The grid gets no colour or TabStop
                ' change.
                Case "XtraDBGrid"
                    ChangeReadonlyGrid(DirectCast(cControl, LANTAVIAGrid.XtraDBGrid), bMakeReadonly, typConnection)
                Case "DateEdit"
                    With DirectCast(cControl, DevExpress.XtraEditors.DateEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case "TimeEdit"
                    With DirectCast(cControl, DevExpress.XtraEditors.TimeEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case "TextEdit"
                    With DirectCast(cControl, DevExpress.XtraEditors.TextEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                ' CheckEdit only toggles its ReadOnly property. Colours and tab order are left as
                ' they are.
                Case "CheckEdit"
                    With DirectCast(cControl, DevExpress.XtraEditors.CheckEdit)
                        .Properties.ReadOnly = bMakeReadonly
                    End With
                Case "ComboBoxEdit"
                    With DirectCast(cControl, DevExpress.XtraEditors.ComboBoxEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                ' In read-only mode the grid stays enabled, so the user can still scroll and
                ' select. Only editing and the new-row line are turned off.
                Case "DataGridView"
                    With CType(cControl, DataGridView)
                        If bMakeReadonly Then
                            .BackgroundColor = wBackColour
                            .ReadOnly = True
                            .AllowUserToAddRows = False
                        Else
                            ' Switching back to editable always sets AllowUserToAddRows and
                            ' Enabled to True, whatever they were before the grid was made
                            ' read-only.
                            .BackgroundColor = wReadOnlyBackColour
                            .ReadOnly = False
                            .AllowUserToAddRows = True
                            .Enabled = True
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case "ListBox"
                    With CType(cControl, ListBox)
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .Enabled = Not bMakeReadonly
                    End With
                Case "LANTAVIA_DX_TreeList"
                    ' The tree list is passed on as a plain Control, so it is
                    ' ChangeReadonlyTreeList that works with its type.
                    ChangeReadonlyTreeList(cControl, bMakeReadonly, typConnection)
                Case "SimpleButton"
                    CType(cControl, DevExpress.XtraEditors.SimpleButton).Enabled = Not bMakeReadonly
                ' This control's own ReadOnly property is set, not Properties.ReadOnly as with the
                ' other DevExpress editors.
                Case "CheckedComboBoxEdit"
                    With CType(cControl, DevExpress.XtraEditors.CheckedComboBoxEdit)
                        .ReadOnly = bMakeReadonly
                        .TabStop = Not bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                    End With
                Case Else
                    ' Containers such as panels and group boxes land here. Only their tab stop
                    ' changes before the recursion below reaches their children.
                    cControl.TabStop = Not bMakeReadonly
            End Select

            '**********************************************************************************

            Select Case cControl.GetType
                ' This second pass matches the exact runtime type, so a subclass of these controls
                ' is not handled here. Every control has already been through the name-based pass
                ' above. The LANTAVIA_DX types fall into its Case Else, so their TabStop has already
                ' been set to the same value.
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)
                    ' The advanced box's browse button is handled first, and then the shared
                    ' text-box settings are applied.
                    ChangeReadonlyAdvTextbox(DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced), bMakeReadonly, typConnection)
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox)
                    ChangeReadonlyTextbox(DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox), bMakeReadonly, typConnection)
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox_Advanced)
                    ' The advanced memo box goes to its own helper. The plain memo box below uses
                    ' the ChangeReadonlyTextbox overload for memo boxes.
                    ChangeReadonlyMemobox_Advanced(DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox_Advanced), bMakeReadonly, typConnection)
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox)
                    ChangeReadonlyTextbox(DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox), bMakeReadonly, typConnection)
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Button)
                    ' As in the first pass, btnClear and btnExit are never enabled or disabled.
                    Select Case cControl.Name
                        Case "btnClear", "btnExit" 'do nothing with the Clear button
                        Case Else
                            DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Button).Enabled = Not bMakeReadonly
                    End Select
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox)
                        .AutoCheck = Not bMakeReadonly
                        .TabStop = Not bMakeReadonly
                    End With
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)
                        .AutoCheck = Not bMakeReadonly
                        .TabStop = Not bMakeReadonly
                    End With
                ' This repeats the first pass's handling of a plain NumericUpDown. A subclass
                ' would match neither pass, because the first pass matches by name.
                Case GetType(System.Windows.Forms.NumericUpDown)
                    With DirectCast(cControl, System.Windows.Forms.NumericUpDown)
                        .ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                    End With
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_TimeEdit)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_TimeEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox)
                        .Properties.ReadOnly = bMakeReadonly
                    End With
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
                Case GetType(LANTAVIA_DX_Controls.LANTAVIA_DX_LookupEdit)
                    With DirectCast(cControl, LANTAVIA_DX_Controls.LANTAVIA_DX_LookupEdit)
                        .Properties.ReadOnly = bMakeReadonly
                        If bMakeReadonly Then
                            .BackColor = wBackColour
                            .ForeColor = wForeColour
                        Else
                            .BackColor = wReadOnlyBackColour
                            .ForeColor = wReadonlyForeColour
                        End If
                        .TabStop = Not bMakeReadonly
                    End With
            End Select
            'recurse all subitems of a container object
            For Each ctlChild As Control In cControl.Controls
                ' Example with bMakeReadonly True on a Panel holding a TextBox: the Panel hits
                ' Case Else and loses its tab stop, and no exact type matches it. The TextBox is
                ' then visited, goes to ChangeReadonlyTextbox, and becomes ReadOnly, leaves the
                ' tab order and takes the read-only colours.
                ChangeReadOnlyObject(ctlChild, bMakeReadonly, typConnection)
            Next ctlChild

        Catch ex As Exception
            ' The exception goes to the connection's handler with this method's name and is not
            ' rethrown, so the caller carries on as if the call had succeeded.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the grid-level read-only option on every view in the grid's view collection, including
    ''' detail views. Column-level flags are left alone.
    ''' </summary>
    Public Shared Sub ChangeReadonlyGrid(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            Dim iLoop As Integer
            ' An empty view collection makes the loop run from 0 to -1, so nothing happens.
            For iLoop = 0 To grdGrid.ViewCollection.Count - 1
                ' Each view is cast to GridView. A view of another kind raises
                ' InvalidCastException, which goes to the handler, and the remaining views are
                ' skipped.
                CType(grdGrid.ViewCollection.Item(iLoop), DevExpress.XtraGrid.Views.Grid.GridView).OptionsBehavior.ReadOnly = bMakeReadonly
            Next iLoop
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Locks or unlocks one named column of a view. It is not called from ChangeReadOnlyObject, so
    ''' callers use it for single columns.
    ''' </summary>
    Public Shared Sub ChangeReadOnlyColumn(ByVal gdvView As LANTAVIAGrid.XtraDBGridView, ByVal sColumnName As String, ByVal bMakeReadOnly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            ' An unknown column name gives Nothing here, and the call then does nothing.
            If gdvView.Columns.Item(sColumnName) IsNot Nothing Then
                Dim xtrColumn As DevExpress.XtraGrid.Columns.GridColumn
                xtrColumn = gdvView.Columns.Item(sColumnName)
                If bMakeReadOnly Then
                    ' AllowEdit is turned off only for date and time repository editors, so their
                    ' pickers can't open. Other columns only get ReadOnly, which still lets the
                    ' cell editor open but blocks changes.
                    If xtrColumn.ColumnEdit IsNot Nothing Then
                        If TypeOf xtrColumn.ColumnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemDateEdit OrElse
                            TypeOf xtrColumn.ColumnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemTimeEdit Then
                            gdvView.Columns.Item(sColumnName).OptionsColumn.AllowEdit = False
                        End If
                    End If
                    gdvView.Columns.Item(sColumnName).OptionsColumn.ReadOnly = True
                Else
                    ' Making the column editable sets both flags to True whatever the editor type,
                    ' and so undoes the AllowEdit change made above.
                    gdvView.Columns.Item(sColumnName).OptionsColumn.AllowEdit = True
                    gdvView.Columns.Item(sColumnName).OptionsColumn.ReadOnly = False
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Applies the full read-only or editable state to a standard TextBox. Unlike
    ''' ChangeReadOnlyObject, it fetches only the one colour pair that matches bMakeReadonly.
    ''' </summary>
    Public Shared Sub ChangeReadonlyTextbox(ByVal txtText As TextBox, ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            Dim wBackColour As Drawing.Color
            Dim wForeColour As Drawing.Color
            ' True takes the read-only pair and False the editable pair. In each case the back
            ' colour is the return value, and wForeColour is passed into the same call.
            If bMakeReadonly Then
                wBackColour = clsSystemColour.GetReadonlyColour(typConnection, wForeColour)
            Else
                wBackColour = clsSystemColour.GetEditableColour(typConnection, wForeColour)
            End If
            txtText.ReadOnly = bMakeReadonly
            ' Read-only boxes are taken out of the tab order, so tabbing skips straight to fields
            ' that can be edited.
            txtText.TabStop = Not bMakeReadonly
            txtText.BackColor = wBackColour
            txtText.ForeColor = wForeColour
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Same steps as the TextBox overload, except that the colours may be replaced by the skin's
    ''' own colours.
    ''' </summary>
    Public Shared Sub ChangeReadonlyTextbox(ByVal txtText As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox, ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            Dim wBackColour As Drawing.Color
            Dim wForeColour As Drawing.Color
            If bMakeReadonly Then
                wBackColour = clsSystemColour.GetReadonlyColour(typConnection, wForeColour)
            Else
                wBackColour = clsSystemColour.GetEditableColour(typConnection, wForeColour)
            End If
            txtText.ReadOnly = bMakeReadonly
            txtText.TabStop = Not bMakeReadonly
            ' String.Contains is case-sensitive, so only a skin name holding that exact text takes
            ' this branch. In that case the colours fetched above are not used.
            If DevExpress.LookAndFeel.UserLookAndFeel.Default.SkinName.Contains("LANTAVIA WXI") Then ' we need to restore the theme colours
                txtText.ResetBackColor()
                txtText.ResetForeColor()
            Else
                txtText.BackColor = wBackColour
                txtText.ForeColor = wForeColour
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Disables the browse button in read-only mode and enables it otherwise. A box without a
    ''' browse button skips this step and is only changed by the text-box helper.
    ''' </summary>
    Public Shared Sub ChangeReadonlyAdvTextbox(ByVal txtText As AdvancedTextBox.AdvancedTextBox _
                                               , ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            If txtText.BrowseButton IsNot Nothing Then
                txtText.BrowseButton.Enabled = Not bMakeReadonly
            End If
            ' The text-box settings are applied through the ChangeReadonlyTextbox overload that
            ' matches this control's type.
            ChangeReadonlyTextbox(txtText, bMakeReadonly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Sub ChangeReadonlyAdvTextbox(ByVal txtText As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced _
                                               , ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            ' Same null check as the AdvancedTextBox overload, so a LANTAVIA_DX advanced box
            ' without a browse button still gets its text settings.
            If txtText.BrowseButton IsNot Nothing Then
                txtText.BrowseButton.Enabled = Not bMakeReadonly
            End If
            ChangeReadonlyTextbox(txtText, bMakeReadonly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Memo-box overload with the same shape as the LANTAVIA_DX_Textbox overload. It is reached
    ''' from the exact-type pass for LANTAVIA_DX_Memobox.
    ''' </summary>
    Public Shared Sub ChangeReadonlyTextbox(ByVal memoText As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox, ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)

        Try
            Dim wBackColour As Drawing.Color
            Dim wForeColour As Drawing.Color
            ' The colour pair is chosen from bMakeReadonly before the skin check, so it is fetched
            ' even when the theme colours replace it.
            If bMakeReadonly Then
                wBackColour = clsSystemColour.GetReadonlyColour(typConnection, wForeColour)
            Else
                wBackColour = clsSystemColour.GetEditableColour(typConnection, wForeColour)
            End If
            memoText.ReadOnly = bMakeReadonly
            memoText.TabStop = Not bMakeReadonly
            ' Same skin rule as the LANTAVIA_DX_Textbox overload: under a matching skin the theme
            ' colours are restored instead of the configured ones.
            If DevExpress.LookAndFeel.UserLookAndFeel.Default.SkinName.Contains("LANTAVIA WXI") Then ' we need to restore the theme colours
                memoText.ResetBackColor()
                memoText.ResetForeColor()
            Else
                memoText.BackColor = wBackColour
                memoText.ForeColor = wForeColour
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region '#Region "Change Read Only form"


End Class
