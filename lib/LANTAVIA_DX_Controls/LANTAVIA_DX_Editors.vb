''' <summary>A CheckEdit (the check box of the LANTAVIA screens).</summary>
Public Class LANTAVIA_DX_Checkbox
    Inherits DevExpress.XtraEditors.CheckEdit
End Class

''' <summary>A CheckEdit drawn as a radio button.</summary>
Public Class LANTAVIA_DX_RadioButton
    Inherits LANTAVIA_DX_Checkbox

    Public Sub New()
        MyBase.New()
        Me.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
    End Sub

End Class

''' <summary>A PanelControl wearing the chosen theme.</summary>
Public Class LANTAVIA_DX_Panel
    Inherits DevExpress.XtraEditors.PanelControl

    Private _eTheme As enumTheme = enumTheme.Default

    Public Property Theme As enumTheme
        Get
            Return _eTheme
        End Get
        Set(ByVal Value As enumTheme)
            _eTheme = Value
            ApplyTheme(Me.LookAndFeel, Value)
        End Set
    End Property

End Class

''' <summary>A GroupControl (the group box of the LANTAVIA screens) wearing the chosen theme.</summary>
Public Class LANTAVIA_DX_Groupbox
    Inherits DevExpress.XtraEditors.GroupControl

    Private _eTheme As enumTheme = enumTheme.Default

    Public Property Theme As enumTheme
        Get
            Return _eTheme
        End Get
        Set(ByVal Value As enumTheme)
            _eTheme = Value
            ApplyTheme(Me.LookAndFeel, Value)
        End Set
    End Property
End Class

''' <summary>
''' A DateEdit that also takes a Windows Forms date picker's settings (Value, Format,
''' CustomFormat, MaxDate, Checked) and raises ValueChanged when the date changes.
''' </summary>
Public Class LANTAVIA_DX_DateEdit
    Inherits DevExpress.XtraEditors.DateEdit

    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private _eFormat As DateTimePickerFormat = DateTimePickerFormat.Long
    Private _sCustomFormat As String = ""

    ''' <summary>Whether a date is chosen (a date picker's check box).</summary>
    Public Property Checked As Boolean = True

    Public Property Value As Date
        Get
            Return Me.DateTime
        End Get
        Set(ByVal Value As Date)
            Me.DateTime = Value
        End Set
    End Property

    Public Property MaxDate As Date
        Get
            Return Me.Properties.MaxValue
        End Get
        Set(ByVal Value As Date)
            Me.Properties.MaxValue = Value
        End Set
    End Property

    Public Property Format As DateTimePickerFormat
        Get
            Return _eFormat
        End Get
        Set(ByVal Value As DateTimePickerFormat)
            _eFormat = Value
            ApplyFormat()
        End Set
    End Property

    Public Property CustomFormat As String
        Get
            Return _sCustomFormat
        End Get
        Set(ByVal Value As String)
            _sCustomFormat = If(Value, "")
            ApplyFormat()
        End Set
    End Property

    Private Sub ApplyFormat()
        Dim sFormat As String
        Select Case _eFormat
            Case DateTimePickerFormat.Custom : sFormat = If(_sCustomFormat = "", "d", _sCustomFormat)
            Case DateTimePickerFormat.Short : sFormat = "d"
            Case DateTimePickerFormat.Time : sFormat = "T"
            Case Else : sFormat = "D"
        End Select
        Me.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.Properties.DisplayFormat.FormatString = sFormat
        Me.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.Properties.EditFormat.FormatString = sFormat
    End Sub

    Protected Overrides Sub OnEditValueChanged()
        MyBase.OnEditValueChanged()
        RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

End Class

''' <summary>A TimeEdit (the time picker of the LANTAVIA screens); Value is its edit value.</summary>
Public Class LANTAVIA_DX_TimeEdit
    Inherits DevExpress.XtraEditors.TimeEdit

    Public Property Value As Object
        Get
            Return Me.EditValue
        End Get
        Set(ByVal Value As Object)
            Me.EditValue = Value
        End Set
    End Property

End Class

''' <summary>
''' A ComboBoxEdit that also takes a Windows Forms combo box's settings (Items, DropDownStyle,
''' MaxDropDownItems, SelectedValue).
''' </summary>
Public Class LANTAVIA_DX_Combobox
    Inherits DevExpress.XtraEditors.ComboBoxEdit

    Private _eDropDownStyle As ComboBoxStyle = ComboBoxStyle.DropDown

    Public ReadOnly Property Items As DevExpress.XtraEditors.Controls.ComboBoxItemCollection
        Get
            Return Me.Properties.Items
        End Get
    End Property

    Public Property DropDownStyle As ComboBoxStyle
        Get
            Return _eDropDownStyle
        End Get
        Set(ByVal Value As ComboBoxStyle)
            _eDropDownStyle = Value
            Me.Properties.TextEditStyle = If(Value = ComboBoxStyle.DropDownList, DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor, DevExpress.XtraEditors.Controls.TextEditStyles.Standard)
        End Set
    End Property

    Public Property MaxDropDownItems As Integer
        Get
            Return Me.Properties.DropDownRows
        End Get
        Set(ByVal Value As Integer)
            Me.Properties.DropDownRows = Value
        End Set
    End Property

    ''' <summary>The chosen item; Nothing clears the choice.</summary>
    Public Property SelectedValue As Object
        Get
            Return Me.SelectedItem
        End Get
        Set(ByVal Value As Object)
            If Value Is Nothing Then
                Me.SelectedIndex = -1
            Else
                Me.SelectedItem = Value
            End If
        End Set
    End Property

End Class

''' <summary>A CheckedListBoxControl (the checked list of the LANTAVIA screens).</summary>
Public Class LANTAVIA_DX_CheckedListBox
    Inherits DevExpress.XtraEditors.CheckedListBoxControl
End Class

''' <summary>A LookUpEdit whose DisplayMember and ValueMember can be set on the control itself.</summary>
Public Class LANTAVIA_DX_LookupEdit
    Inherits DevExpress.XtraEditors.LookUpEdit

    Public Property DisplayMember As String
        Get
            Return Me.Properties.DisplayMember
        End Get
        Set(ByVal Value As String)
            Me.Properties.DisplayMember = Value
        End Set
    End Property

    Public Property ValueMember As String
        Get
            Return Me.Properties.ValueMember
        End Get
        Set(ByVal Value As String)
            Me.Properties.ValueMember = Value
        End Set
    End Property

End Class

''' <summary>A PictureEdit (the picture box of the LANTAVIA screens).</summary>
Public Class LANTAVIA_DX_Picturebox
    Inherits DevExpress.XtraEditors.PictureEdit
End Class

''' <summary>A ProgressBarControl (the progress bar of the LANTAVIA screens).</summary>
Public Class LANTAVIA_DX_ProgressBar
    Inherits DevExpress.XtraEditors.ProgressBarControl
End Class

''' <summary>A SplitterControl (the splitter of the LANTAVIA screens).</summary>
Public Class LANTAVIA_DX_Splitter
    Inherits DevExpress.XtraEditors.SplitterControl
End Class

''' <summary>An XtraTabControl wearing the chosen theme.</summary>
Public Class LANTAVIA_DX_Tab
    Inherits DevExpress.XtraTab.XtraTabControl

    Private _eTheme As enumTheme = enumTheme.Default

    Public Property Theme As enumTheme
        Get
            Return _eTheme
        End Get
        Set(ByVal Value As enumTheme)
            _eTheme = Value
            ApplyTheme(Me.LookAndFeel, Value)
        End Set
    End Property

End Class

''' <summary>An XtraTabPage (a page of LANTAVIA_DX_Tab).</summary>
Public Class LANTAVIA_DX_TabPage
    Inherits DevExpress.XtraTab.XtraTabPage
End Class
