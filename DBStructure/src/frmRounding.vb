' Lets the user edit one rounding rule per grid row (digit, direction code, nearest value), then
' validate it and save it through clsRounding. The grid's rows come from
' clsRounding.GetRoundingDataView on Load, and the ROUND_DIGITS preference sets _iMaxDigit, the
' number of leading rows that can be edited and saved. Direction codes are resolved to IDs through
' the hidden txtBrowseTextBox lookup, either when a browse key is pressed or when the cell is
' edited. _bIsLoading stops the cell write-backs from those lookups from starting the handlers
' again. Save runs ValidateForm, then SaveFormToClass, then clsRounding.SaveRounding, and stops at
' the first step that returns False.
Imports DBStructure.Mod_GlobalVariables
Imports LANTAVIAGrid
Imports LANTAVIA_DX_Controls
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports LANTAVIA.Enums

Public Class frmRounding
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Count of editable, saved rows; 10 is also the value Load computes for a single rounding
    ''' digit, and it stays 10 if Load fails.
    ''' </summary>
    Private _iMaxDigit As Integer = 10
    ''' <summary>
    ''' Never placed on the form; it only resolves ROUNDING_DIRECTION codes to IDs for the grid
    ''' cells.
    ''' </summary>
    Private txtBrowseTextBox As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    ''' <summary>
    ''' Filled by SaveFormToClass with one element per saved row, then passed to
    ''' clsRounding.SaveRounding.
    ''' </summary>
    Private _typRounding As cls_Rounding()
    Private _insRoundingClass As clsRounding
    Private _typClientPreferences As clsDefaultValueVar
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Re-entrancy guard: set while a handler is writing lookup results back into the grid, so the
    ''' CellValueChanged and key events raised by those writes return at once.
    ''' </summary>
    Private _bIsLoading As Boolean


    Public Sub New(typConnection As IConnectionVars)
        MyBase.New()

        ' The connection is stored before InitializeComponent because every handler, including
        ' Resize, sends its errors to _typConnection.chlHandler.
        _typConnection = typConnection
        _insRoundingClass = New clsRounding(typConnection)
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' Adds the single table style and its columns to grdRounding; Resize calls it every time, so
    ''' the count check makes only the first call do any work.
    ''' </summary>
    Private Sub SetTableStyle()
        ' ##ModelId=3E310A5D0308
        '
        '   Create grid style for main grid table
        '
        Try
            Dim grdMainTableStyle As LANTAVIAGrid.clsXtraDBGridTableStyle
            Dim objGridColumn As LANTAVIAGrid.DataGridColumnStyle
            Dim colDigit As LANTAVIAGrid.DataGridTextColumn
            Dim colDirection As LANTAVIAGrid.DataGridTextColumn
            Dim colNearest As LANTAVIAGrid.DataGridTextColumn
            Dim colDirectionId As LANTAVIAGrid.DataGridTextColumn
            Dim colId As LANTAVIAGrid.DataGridTextColumn

            If grdRounding.TableStyles.Count() > 0 Then
                Exit Sub
            End If

            grdMainTableStyle = New LANTAVIAGrid.clsXtraDBGridTableStyle(grdRounding)
            ' USED TO GET THE SAME COMMON SETTING
            grdMainTableStyle.MappingName = "Table"
            grdMainTableStyle.AllowSorting = True
            grdMainTableStyle.RowHeadersVisible = False

            colDigit = New LANTAVIAGrid.DataGridTextColumn
            colDirection = New LANTAVIAGrid.DataGridTextColumn
            colNearest = New LANTAVIAGrid.DataGridTextColumn
            colDirectionId = New LANTAVIAGrid.DataGridTextColumn
            colId = New LANTAVIAGrid.DataGridTextColumn

            'Set Main Table Columns
            gcmlFunction.SetGridCol(colDigit, "Digit", "Digit", 60, HorizontalAlignment.Center, "", 1)
            gcmlFunction.SetGridCol(colDirection, "DirectionCode", "Direction", 200, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colNearest, "NearestValue", "Nearest Value", 80, HorizontalAlignment.Center, "", 1)
            'Hidden columns for receiving ID values
            gcmlFunction.SetGridCol(colDirectionId, "DirectionID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colId, "ID", "", 0, HorizontalAlignment.Left, "", 1)
            ' Users can't edit the row key, its digit or the resolved ID directly; DirectionID
            ' changes only through the direction lookup.
            DirectCast(colDigit, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True
            DirectCast(colId, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True
            DirectCast(colDirectionId, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True

            'Add columns To the grid table style collections
            With grdMainTableStyle.GridColumnStyles
                .Add(colDigit)
                .Add(colDirection)
                .Add(colNearest)
                .Add(colDirectionId)
                .Add(colId)
            End With

            'Assign the elements to the grid
            grdRounding.TableStyles.Add(grdMainTableStyle)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the rows and works out _iMaxDigit; this needs _typClientPreferences to have been
    ''' created by the Resize handler first, otherwise the exception goes to Err_Handler and
    ''' _iMaxDigit stays 10.
    ''' </summary>
    Private Sub frmRounding_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            txtBrowseTextBox.CentralHandler = _typConnection.chlHandler
            grdRounding.DataSource = _insRoundingClass.GetRoundingDataView()
            Dim iRoundDigits As Integer = Val(_typClientPreferences.GetValue("ROUND_DIGITS", LANTAVIA.Enums.EnumReturnValue.ReturnDefault))
            ' A value of zero, a negative value or a non-numeric one (Val gives 0) is raised to 1,
            ' so at least 10 rows stay editable.
            If iRoundDigits < 1 Then
                iRoundDigits = 1
            End If
            ' 10 raised to the digit count: ROUND_DIGITS 1 gives 10 rows, 2 gives 100. The Double
            ' result is converted to Integer, so a digit count above 9 overflows and is reported
            ' through Err_Handler.
            _iMaxDigit = 10 ^ iRoundDigits

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the "ROUNDING" preference reader the first time the form is resized, then makes sure
    ''' the table style exists.
    ''' </summary>
    Private Sub frmRounding_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            If _typClientPreferences Is Nothing Then
                _typClientPreferences = New clsDefaultValueVar(_typConnection, "ROUNDING")
            End If
            SetTableStyle()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdRounding_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grdRounding.Resize
        Try
            ' Passes the index of the DirectionCode column and 100 to the shared grid resize
            ' helper.
            gcmlFunction.ResizeGrid(grdRounding, grdRounding.ColIndex("DirectionCode"), 100)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Switches both user-editable columns together; Digit, ID and DirectionID were already made
    ''' read-only in SetTableStyle.
    ''' </summary>
    Private Sub SetGridColumnsReadOnly(bReadOnly As Boolean)

        Try
            clsCommonFunctions.ChangeReadOnlyColumn(gdvRounding, "DirectionCode", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvRounding, "NearestValue", bReadOnly, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdRounding_CurrentCellChanged(sender As Object, e As EventArgs) Handles grdRounding.CurrentCellChanged

        Dim iRow As Integer
        Dim bReadOnlyRow As Boolean
        Try
            iRow = grdRounding.CurrentRowIndex
            If iRow < 0 Then
                Exit Sub
            End If
            ' Row indexes are zero-based, so with _iMaxDigit 10, rows 0 to 9 stay editable and row
            ' 10 onward is locked.
            bReadOnlyRow = iRow >= _iMaxDigit
            SetGridColumnsReadOnly(bReadOnlyRow)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' When the user edits a direction code, it is resolved to an ID. Other columns keep whatever
    ''' was typed.
    ''' </summary>
    Private Sub gdvRounding_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvRounding.CellValueChanged

        Dim ColumnName As String
        Try
            ' Returns when the change came from this form's own write-back, or before any data is
            ' bound.
            If _bIsLoading Or grdRounding.DataSource Is Nothing Then Exit Sub
            _bIsLoading = True
            If gdvRounding.ActiveEditor IsNot Nothing Then
                ' Commits the value still in the editor so that the lookup reads the cell as
                ' typed.
                gdvRounding.CloseEditor()
            End If

            ColumnName = e.Column.FieldName

            Select Case ColumnName
                Case "DirectionCode"
                    colDirection_ValueChanged(sender, New System.EventArgs)
            End Select
            _bIsLoading = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Clears the guard on error too; otherwise every later edit would be ignored.
            _bIsLoading = False
        End Try
    End Sub
    ''' <summary>
    ''' Turns a browse key on the DirectionCode column into a lookup. The key is marked handled so
    ''' the grid does not act on it as well.
    ''' </summary>
    Private Sub grdRounding_ProcessGridKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdRounding.ProcessGridKey
        Dim ColumnName As String
        Try
            ' Read-only or non-editable views, and key events raised during a write-back, are
            ' ignored.
            If _bIsLoading Or Not gdvRounding.OptionsBehavior.Editable Or gdvRounding.OptionsBehavior.ReadOnly Then Exit Sub
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                If gdvRounding.ActiveEditor IsNot Nothing Then
                    gdvRounding.CloseEditor()
                End If
                _bIsLoading = True
                e.Handled = True
                ColumnName = gdvRounding.FocusedColumn.FieldName

                Select Case ColumnName
                    Case "DirectionCode"
                        colDirection_KeyDown(sender, e)
                End Select
                _bIsLoading = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Gives the editor for the direction column the browse-field colour, which marks it as a
    ''' lookup field; every other column's editor gets the standard window colour.
    ''' </summary>
    Private Sub gdvRounding_ShownEditor(sender As Object, e As EventArgs) Handles gdvRounding.ShownEditor

        Dim ColumnName As String
        Try
            If gdvRounding.OptionsBehavior.ReadOnly Then Exit Sub

            ColumnName = gdvRounding.FocusedColumn.FieldName

            Select Case ColumnName
                Case "DirectionCode"
                    gdvRounding.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else
                    gdvRounding.ActiveEditor.BackColor = SystemColors.Window
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Browse-key path. It checks the key again with clsCommonFunctions and refuses rows at or
    ''' beyond _iMaxDigit, even though those columns are already read-only there.
    ''' </summary>
    Private Sub colDirection_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If Not clsCommonFunctions.IsBrowseKeyPressed(e, _typConnection) Then
                Exit Sub
            End If

            With grdRounding
                If .ReadOnly Or .CurrentRowIndex >= _iMaxDigit Then
                    Exit Sub
                End If
            End With

            Dim lRoundingId As Long

            With txtBrowseTextBox
                .MenuName = ""
                .ParamName = "ROUNDING_DIRECTION"
                ' The current cell's text is the starting search text for the lookup.
                .Text = grdRounding.Item(grdRounding.CurrentCell)
                .LookupCode(True)
                lRoundingId = .ID
            End With

            ' An ID of 0 or less means nothing was picked, so the row keeps its previous ID and
            ' code.
            If lRoundingId > 0 Then
                With grdRounding
                    .Item(.CurrentRowIndex, .ColIndex("DirectionID")) = lRoundingId
                    .Item(.CurrentRowIndex, .ColIndex("DirectionCode")) = txtBrowseTextBox.Code
                End With
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Typed-edit path. It uses LookupCode(False), where the browse-key path uses LookupCode(True).
    ''' </summary>
    Private Sub colDirection_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If grdRounding.ReadOnly Then Exit Sub
            With grdRounding
                ' The ID is cleared first, so a code that doesn't resolve leaves DirectionID at 0
                ' and ValidateForm refuses the save.
                .Item(.CurrentRowIndex, .ColIndex("DirectionID")) = 0
            End With
            Dim lRoundingId As Long
            With txtBrowseTextBox
                .MenuName = ""
                .ParamName = "ROUNDING_DIRECTION"
                .Text = grdRounding.Item(grdRounding.CurrentCell)
                .LookupCode(False)
                lRoundingId = .ID
            End With

            If lRoundingId > 0 Then
                With grdRounding
                    .Item(.CurrentRowIndex, .ColIndex("DirectionID")) = lRoundingId
                    .Item(.CurrentRowIndex, .ColIndex("DirectionCode")) = txtBrowseTextBox.Code
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            SaveRounding()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when each of the first _iMaxDigit rows has a DirectionID of at least 1. An
    ''' early exit or an exception leaves the default False.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim iCounter As Integer
        Try
            Dim tmpDataView As DataView = grdRounding.DataSource
            For iIndex As Integer = 0 To _iMaxDigit - 1
                ' If the view has fewer than _iMaxDigit rows, the index fails and the error goes
                ' to Err_Handler, so the form is not valid.
                If tmpDataView(iIndex).Item("DirectionID") < 1 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmRounding_1", MsgBoxStyle.Exclamation)
                    Exit Function
                End If
            Next iIndex
            tmpDataView = Nothing
            ValidateForm = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Copies only the first _iMaxDigit rows into a new cls_Rounding array, after validation
    ''' passes.
    ''' </summary>
    Private Function SaveFormToClass() As Boolean

        Try
            If Not ValidateForm() Then
                Exit Function
            End If
            ' Sizes the array to _iMaxDigit elements (indexes 0 to _iMaxDigit - 1); earlier
            ' contents are discarded.
            ReDim _typRounding(_iMaxDigit - 1)
            For iIndex As Integer = 0 To _iMaxDigit - 1
                _typRounding(iIndex) = New cls_Rounding
                With CType(grdRounding.DataSource, DataView)
                    ' Val of the text form turns an empty or DBNull cell into 0 instead of raising
                    ' an error.
                    _typRounding(iIndex).ID = Val(.Item(iIndex).Item("ID").ToString)
                    _typRounding(iIndex).Digit = Val(.Item(iIndex).Item("Digit").ToString)
                    _typRounding(iIndex).DirectionID = Val(.Item(iIndex).Item("DirectionID").ToString)
                    _typRounding(iIndex).NearestValue = Val(.Item(iIndex).Item("NearestValue").ToString)
                End With
            Next iIndex
            SaveFormToClass = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Shows the saved message only when clsRounding.SaveRounding returns True. A failed validation
    ''' has already shown its own message.
    ''' </summary>
    Private Sub SaveRounding()
        Try
            If Not SaveFormToClass() Then
                Exit Sub
            End If
            If _insRoundingClass.SaveRounding(_typRounding) Then
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


End Class
