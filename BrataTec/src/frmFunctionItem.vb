' A dialog for entering, editing or viewing one function record held in a cls_Function object. The
' caller sets Mode, WebMode and FunctionClass before showing the form, because Load reads WebMode
' to fill the type combo and then copies the object's fields into the controls. Save validates the
' inputs and writes them back into that same object, then closes with DialogResult OK, so the
' caller reads the edited object afterwards. Exit closes with Cancel and writes nothing to the
' object.
Imports DevExpress.XtraEditors
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports DBStructure
Imports BrataTec.Mod_Common
Partial Public Class frmFunctionItem
    Private _eMode As enumFormOpeningMode
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Setting the mode also renames and retitles the form. Only ViewMode changes behaviour, by
    ''' making the controls read-only straight away, so it must be set after construction, when the
    ''' controls exist.
    ''' </summary>
    Public Property Mode() As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal value As enumFormOpeningMode)
            _eMode = value
            Select Case value
                Case enumFormOpeningMode.EntryMode
                    Me.Name = "frmFunctionItem_Entry"
                    Me.Text = "Function - Entry"
                Case enumFormOpeningMode.EditMode
                    Me.Name = "frmFunctionItem_Edit"
                    Me.Text = "Function - Edit"
                Case enumFormOpeningMode.ViewMode
                    Me.Name = "frmFunction_View"
                    Me.Text = "Function - View"
                    Call ChangeReadonly(True)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' A new cls_Function is created by default, so Load always copies it into the form unless the
    ''' caller assigns Nothing. In that case the notes box is instead prefilled with the Windows
    ''' user name.
    ''' </summary>
    Private _typFunction As New cls_Function
    Public Property FunctionClass() As cls_Function
        Get
            Return _typFunction
        End Get
        Set(ByVal Value As cls_Function)
            _typFunction = Value
        End Set
    End Property
    Private _bWebMode As Boolean
    Public Property WebMode() As Boolean
        Get
            Return _bWebMode
        End Get
        Set(ByVal value As Boolean)
            _bWebMode = value
        End Set
    End Property
    Private Sub frmFunctionItem_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' The combo must be filled before LoadClassToForm picks a SelectedIndex in it.
            Call PopulateCombo()
            If _typFunction IsNot Nothing Then
                Call LoadClassToForm()
            Else
                txtNotes.Text = Environment.UserName & " - "
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub PopulateCombo()
        Try
            ' Each item carries its function type code as a hidden string. Web mode offers two
            ' types, and desktop mode offers one.
            If _bWebMode Then
                Call cmbType.Items.Add(New cls_ComboItem("Web Menu", "20"))
                Call cmbType.Items.Add(New cls_ComboItem("Web Security Flag", "21"))
            Else
                Call cmbType.Items.Add(New cls_ComboItem("Menu Function", "2"))
            End If
            Call cmbType.Refresh()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub LoadClassToForm()
        Try
            txtName.Text = _typFunction.Code
            txtTitle.Text = _typFunction.Description
            ' Index 0 is the default. The search below runs only in web mode, because the desktop
            ' combo has a single item.
            cmbType.SelectedIndex = 0
            If _bWebMode Then
                For i As Integer = 0 To cmbType.Items.Count - 1
                    ' The hidden string is converted to Double for comparison. For example, a Type
                    ' of 21 matches "21" and selects index 1; if nothing matches, index 0 stays
                    ' selected.
                    If CType(CType(cmbType.Items(i), cls_ComboItem).HiddenValue, Double) = _typFunction.Type Then
                        cmbType.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
            ' The label's Tag holds the date format pattern passed to FormatDate.
            lblLastUpdatedDate.Text = gmlpProcessor.FormatDate(_typFunction.LastUpdated, CStr(lblLastUpdatedDate.Tag))
            txtNotes.Text = _typFunction.Notes
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)
        Try
            Call gcmlCommonFunction.ChangeReadonlyForm(Me, bMakeReadonly)
            ' The combo is handled separately from the general form call, with txtType passed
            ' alongside it.
            Call clsCommonFunctions.ChangeReadonlyComboBox(cmbType, txtType, bMakeReadonly, gtypConnection)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            If SaveFormToClass() Then

                ' Returning OK lets the caller tell a completed save apart from Exit's Cancel.
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Function SaveFormToClass() As Boolean
        Try
            ' Each check returns False before anything is copied, so a failed validation leaves
            ' the object untouched and the dialog open.
            If txtName.Text.Trim = "" Then
                gchlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblName.Text)
                Return False
            End If

            If txtTitle.Text.Trim = "" Then
                gchlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblTitle.Text)
                Return False
            End If

            ' Release notes are compulsory only when entering a new function; edits may leave them
            ' blank.
            If txtNotes.Text.Trim = "" And _eMode = enumFormOpeningMode.EntryMode Then
                MessageBox.Show("You now need to add a release note for all new security functions")
                txtNotes.Focus()
                Return False
            End If

            _typFunction.Code = txtName.Text
            _typFunction.Description = txtTitle.Text
            ' The selected item's hidden string becomes the enum value, so "20" gives type 20.
            _typFunction.Type = CType(CType(cmbType.SelectedValue, cls_ComboItem).HiddenValue, enumFunctionType)
            ' User and timestamp are overwritten on every successful save, replacing whatever was
            ' loaded.
            _typFunction.UserID = gchlHandler.UserID
            _typFunction.LastUpdated = Now()
            _typFunction.Notes = txtNotes.Text

            Return True

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' A small nested holder pairing an integer code with a description string, defaulting the
    ''' description to empty.
    ''' </summary>
    Private Class ComboItem
        Public Code As Integer
        Public Description As String = ""
        Public Sub New(ByVal iCode As Integer, ByVal sDescription As String)
            Code = iCode
            Description = sDescription
        End Sub
    End Class
End Class
