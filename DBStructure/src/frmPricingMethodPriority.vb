' Maintains the list of pricing method priorities in a grid. Initialise builds the column layout,
' binds the DataView returned by clsPricingMethodPriority and records how many rows were loaded.
' The opening mode, set through Mode before Initialise, decides which columns are shown and which
' are editable, both at load and each time the current cell moves. Saving runs through
' SavePricingMethodPriority, which validates the view, converts it into cls_PricingMethodPriority
' objects, stores them and then reloads the grid. Each event handler and helper sends exceptions
' to the connection's error handler instead of letting them escape.
Imports LANTAVIAGrid
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class frmPricingMethodPriority
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Compared with CurrentRowIndex in the cell-change handler to decide whether the Priority
    ''' column is read-only.
    ''' </summary>
    Private _iMaxPricingMethodPriority As Integer
    ''' <summary>
    ''' Filled by SaveFormToClass from the grid's view and passed to SavePricingMethodPrioritys; it
    ''' holds the last converted set between those two steps.
    ''' </summary>
    Private _typPricingMethodPriority() As cls_PricingMethodPriority
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Read by SetTableStyle, the Load handler, the cell-change handler and ValidateForm, so it
    ''' needs to be set before Initialise runs.
    ''' </summary>
    Private _eMode As enumFormOpeningMode

    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        MyBase.New()
        _typConnection = typConnection
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    Public Property Mode() As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            _eMode = Value
            ' Only READ_ONLY touches the button, and the setter never enables it again, so
            ' switching to another mode afterwards leaves Save disabled.
            If _eMode = enumFormOpeningMode.READ_ONLY Then
                btnSave.Enabled = False
            End If
        End Set
    End Property
    Private Sub SetTableStyle()
        Try
            ' Returns early once a style exists, so calling Initialise again does not add a second
            ' set of columns.
            If grdPricingMethodPriority.TableStyles.Count() > 0 Then Return
            'create a new datagridtablestyle object

            Dim tsTableStyle As clsXtraDBGridTableStyle = New clsXtraDBGridTableStyle(grdPricingMethodPriority)
            tsTableStyle.MappingName = "Table"
            tsTableStyle.AllowSorting = True
            tsTableStyle.RowHeadersVisible = False

            Dim tcColumnStyleCode As DataGridTextColumn = New DataGridTextColumn()
            Dim tcColumnStyleDescription As DataGridTextColumn = New DataGridTextColumn()
            Dim tcColumnStylePriority As DataGridTextColumn = New DataGridTextColumn()
            Dim tcColumnStyleEnum As DataGridTextColumn = New DataGridTextColumn()
            Dim tcColumnStyleID As DataGridTextColumn = New DataGridTextColumn()

            gcmlFunction.SetGridCol(tcColumnStyleCode, "Code", "Code", 150, HorizontalAlignment.Left, , 1)
            gcmlFunction.SetGridCol(tcColumnStyleDescription, "Description", "Description", 200, HorizontalAlignment.Left, , 1)
            gcmlFunction.SetGridCol(tcColumnStylePriority, "Priority", "Priority", 100, HorizontalAlignment.Center, , 1)
            ' EnumID is visible, 100 wide with the header "Enum", only in SET_PRIORITY mode, where
            ' ValidateForm checks it for duplicates; in other modes it has zero width and no
            ' header.
            If _eMode = enumFormOpeningMode.SET_PRIORITY Then
                gcmlFunction.SetGridCol(tcColumnStyleEnum, "EnumID", "Enum", 100, HorizontalAlignment.Center, , 1)
            Else
                gcmlFunction.SetGridCol(tcColumnStyleEnum, "EnumID", "", 0, HorizontalAlignment.Center, , 1)
            End If
            ' ID stays in the layout at zero width and is hidden in every mode.
            gcmlFunction.SetGridCol(tcColumnStyleID, "ID", "", 0, HorizontalAlignment.Left, , 1)

            With tsTableStyle.GridColumnStyles
                .Add(tcColumnStyleCode)
                .Add(tcColumnStyleDescription)
                .Add(tcColumnStylePriority)
                .Add(tcColumnStyleEnum)
                .Add(tcColumnStyleID)
            End With

            grdPricingMethodPriority.TableStyles.Add(tsTableStyle)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub frmPricingMethodPriority_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Code and Description start read-only only in EDIT_MODE, while Priority starts
            ' read-only in every mode until the current cell moves and the cell-change handler
            ' recomputes the flags.
            SetGridColumnsReadOnly(_eMode = enumFormOpeningMode.EDIT_MODE, True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdPricingMethodPriority_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPricingMethodPriority.Resize
        Try
            ' Passes the Description column's index and 200, the same width that column gets in
            ' SetTableStyle.
            gcmlFunction.ResizeGrid(grdPricingMethodPriority, grdPricingMethodPriority.ColIndex("Description"), 200)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub LoadPricingMethodPriorityToGrid()
        Try
            ' Replaces the whole data source, so any unsaved edits in the grid are dropped;
            ' callers read the new DataView's Count afterwards.
            grdPricingMethodPriority.DataSource = clsPricingMethodPriority.GetPricingMethodPriority(_typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub Initialise()
        Try
            ' Order matters: style first, then data, then the row count, which reads the view that
            ' LoadPricingMethodPriorityToGrid has just bound.
            SetTableStyle()
            LoadPricingMethodPriorityToGrid()
            ' Row count at load, used to tell loaded rows from added ones. It is recomputed
            ' after the reload that follows a save.
            _iMaxPricingMethodPriority = CType(grdPricingMethodPriority.DataSource, DataView).Count
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub grdPricingMethodPriority_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPricingMethodPriority.CurrentCellChanged
        Try
            Dim iRow As Integer
            iRow = grdPricingMethodPriority.CurrentRowIndex
            ' When there is no current row, the read-only flags are left as they were.
            If iRow >= 0 Then
                Dim bCanEditFirstFields, bCanEditPriority As Boolean
                ' Both values are read-only flags for SetGridColumnsReadOnly, so Code and
                ' Description become read-only in every mode except SET_PRIORITY.
                bCanEditFirstFields = _eMode <> enumFormOpeningMode.SET_PRIORITY
                ' Priority is writable in SET_PRIORITY mode. Otherwise it is read-only outside
                ' EDIT_MODE, and in EDIT_MODE only for rows at or past the loaded count. With 5
                ' loaded rows in EDIT_MODE, row 3 gives False (writable) and row 5 gives True.
                bCanEditPriority = If(_eMode = enumFormOpeningMode.SET_PRIORITY, False, (iRow >= _iMaxPricingMethodPriority) OrElse _eMode <> enumFormOpeningMode.EDIT_MODE)
                SetGridColumnsReadOnly(bCanEditFirstFields, bCanEditPriority)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Changes read-only on the grid view's columns: Code and Description share one flag, and
    ''' Priority has its own.
    ''' </summary>
    Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean, ByVal bReadOnlyPriority As Boolean)
        Try
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPricingMethodPriority, "Code", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPricingMethodPriority, "Description", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPricingMethodPriority, "Priority", bReadOnlyPriority, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SavePricingMethodPriority()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Function ValidateForm() As Boolean
        ' Starts False so that any early exit or caught exception reports the form as invalid.
        ValidateForm = False
        Try
            Dim htPriorityEnumAvailability As New Hashtable
            Dim iPreviousPriority, iEnumValue As Integer
            With CType(grdPricingMethodPriority.DataSource, DataView)
                ' Sorting by Priority lets the loop compare neighbours, and each row must be
                ' exactly one more than the row before. So 1,2,4 fails at the third row because 4
                ' is not 2+1, a repeated 2,2 fails too, and 3,4,5 passes because the starting
                ' value is not checked. With fewer than two rows the loop does not run.
                .Sort = "Priority"
                For iLoop As Integer = 1 To .Count - 1
                    iPreviousPriority = CInt(Val(.Item(iLoop - 1).Item("Priority").ToString))
                    If CInt(Val(.Item(iLoop).Item("Priority").ToString)) <> iPreviousPriority + 1 Then
                        _typConnection.chlHandler.MLMsg_Handler("frmPricingMethodPriority_1", MsgBoxStyle.Exclamation)
                        Exit Function
                    End If
                Next
                ' The sort is cleared only after the sequence passes; when validation fails, the
                ' view keeps its Priority order.
                .Sort = ""
                If _eMode = enumFormOpeningMode.SET_PRIORITY Then
                    For iLoop As Integer = 0 To .Count - 1
                        iEnumValue = CInt(Val(.Item(iLoop).Item("EnumID").ToString))

                        ' The Hashtable is keyed by EnumID, so a second row with the same value
                        ' finds an entry and fails validation. Blank or non-numeric values become
                        ' 0 through Val, so two such rows count as duplicates.
                        If IsNothing(htPriorityEnumAvailability(iEnumValue)) Then
                            htPriorityEnumAvailability(iEnumValue) = iEnumValue
                        Else
                            _typConnection.chlHandler.MLMsg_Handler("frmPricingMethodPriority_2", MsgBoxStyle.Exclamation)
                            Exit Function
                        End If
                    Next
                End If
            End With
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Private Function SaveFormToClass() As Boolean
        SaveFormToClass = False
        Try
            ' Stops before conversion when ValidateForm has already shown its message.
            If ValidateForm() = False Then Exit Function
            _typPricingMethodPriority = clsPricingMethodPriority.GetPricingMethodPrioritys(CType(grdPricingMethodPriority.DataSource, DataView), _typConnection)
            ' A zero-length result returns False, so SavePricingMethodPrioritys is not called.
            Return _typPricingMethodPriority.Length > 0
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Private Sub SavePricingMethodPriority()
        Try
            If SaveFormToClass() Then
                ' After a successful store the grid is reloaded and the count reset, so rows just
                ' added are then treated as loaded rows. If the store reports failure, the grid
                ' and the count stay as they were and no message is shown.
                If clsPricingMethodPriority.SavePricingMethodPrioritys(_typPricingMethodPriority, _typConnection) Then
                    LoadPricingMethodPriorityToGrid()
                    _iMaxPricingMethodPriority = CType(grdPricingMethodPriority.DataSource, DataView).Count
                    _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
