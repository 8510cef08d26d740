' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraEditors.Repository, .Controls and .Mask
' (the Properties objects of the editors, editor buttons, item collections), with only the members the project calls.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors.Mask

    ''' <summary>
    ''' Settings objects for editors and grid in-place editors (repository items), their mask,
    ''' button, item and column collections, and the enums they use, kept as plain data for Windows
    ''' Forms controls to read. A change to a property, the appearance, the mask, the buttons or the
    ''' items reaches the item's OnChanged, which raises PropertiesChanged unless BeginUpdate or
    ''' BeginInit calls are still open. The matching EndUpdate or EndInit raises it once the count
    ''' is back to zero. Lookup items turn a DataSet, DataTable, BindingSource, list or sequence
    ''' into a row list. They find a row by comparing field values: numbers by value, other values
    ''' by their text.
    ''' </summary>
    Public Enum MaskType
        None = 0
        DateTime = 1
        DateTimeAdvancingCaret = 2
        Numeric = 3
        RegEx = 4
        Regular = 5
        Simple = 6
        Custom = 7
        TimeSpan = 8
    End Enum

    ''' <summary>Input mask of a text editor: a Numeric mask lets only numbers be typed, the other kinds are held.</summary>
    Public Class MaskProperties
        Public Event Changed As EventHandler
        Private _type As MaskType = MaskType.None
        Private _mask As String = ""
        Public Property MaskType As MaskType
            Get
                Return _type
            End Get
            Set(value As MaskType)
                _type = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property EditMask As String
            Get
                Return _mask
            End Get
            Set(value As String)
                _mask = If(value, "") : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property UseMaskAsDisplayFormat As Boolean

        ''' <summary>True when the typed character may stand in the text under this mask.</summary>
        Friend Function AllowsChar(ByVal c As Char) As Boolean
            If Char.IsControl(c) Then Return True
            Select Case _type
                Case MaskType.Numeric
                    Dim sep = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                    If Char.IsDigit(c) OrElse c = "-"c Then Return True
                    If sep.Contains(c) Then Return Not (_mask.StartsWith("d", StringComparison.OrdinalIgnoreCase) OrElse _mask.StartsWith("n0", StringComparison.OrdinalIgnoreCase) OrElse _mask = "#" OrElse _mask.StartsWith("f0", StringComparison.OrdinalIgnoreCase))
                    Return False
                ' Every mask kind other than Numeric lets any character through here, whereas
                ' DevExpress also enforces DateTime, RegEx, Simple and the other mask kinds on
                ' what is typed.
                Case Else
                    Return True
            End Select
        End Function
    End Class

    ''' <summary>Mask settings given as name/value pairs; "mask" is the edit mask.</summary>
    Public Class MaskSettings
        Private ReadOnly _mask As MaskProperties
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Sub New(ByVal mask As MaskProperties)
            _mask = mask
        End Sub
        Public Sub [Set](ByVal sName As String, ByVal oValue As Object)
            _values(sName) = oValue
            If String.Equals(sName, "mask", StringComparison.OrdinalIgnoreCase) Then _mask.EditMask = Convert.ToString(oValue)
        End Sub
        Public Function [Get](ByVal sName As String) As Object
            Dim o As Object = Nothing
            _values.TryGetValue(sName, o)
            Return o
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Glyph = 0
        Close = 1
        Right = 2
        Left = 3
        Up = 4
        Down = 5
        Ok = 6
        Plus = 7
        Minus = 8
        Redo = 9
        Undo = 10
        Ellipsis = 11
        Combo = 12
        Delete = 13
        Search = 14
        Clear = 15
        SpinUp = 16
        SpinDown = 17
        SpinRight = 18
        SpinLeft = 19
        DropDown = 20
    End Enum

    Public Enum CheckBoxStyle
        [Default] = 0
        Custom = 1
        Radio = 2
        CheckBox = 3
        SvgCheckBox1 = 4
        SvgRadio1 = 5
        SvgRadio2 = 6
        SvgRadioButton1 = 7
        SvgToggle1 = 8
        SvgFlag1 = 9
        SvgHeart = 10
        SvgStar = 11
        SvgThumb = 12
        SvgLock = 13
    End Enum

    Public Enum BorderStyles
        [Default] = 0
        NoBorder = 1
        Simple = 2
        Flat = 3
        HotFlat = 4
        UltraFlat = 5
        Style3D = 6
        Office2003 = 7
    End Enum

    Public Enum TextEditStyles
        Standard = 0
        DisableTextEditor = 1
        HideTextEditor = 2
    End Enum

    Public Enum PictureSizeMode
        Clip = 0
        Stretch = 1
        Zoom = 2
        StretchHorizontal = 3
        StretchVertical = 4
        Squeeze = 5
    End Enum

    Friend Enum ShowDropDown
        Never = 0
        SingleClick = 1
        DoubleClick = 2
    End Enum

    Public Class CheckBoxOptions
        Public Event Changed As EventHandler
        Private _style As CheckBoxStyle
        Public Property Style As CheckBoxStyle
            Get
                Return _style
            End Get
            Set(value As CheckBoxStyle)
                _style = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Friend ReadOnly Property IsRadio As Boolean
            Get
                Return _style = CheckBoxStyle.Radio OrElse _style = CheckBoxStyle.SvgRadio1 OrElse _style = CheckBoxStyle.SvgRadio2 OrElse _style = CheckBoxStyle.SvgRadioButton1
            End Get
        End Property
    End Class

    ''' <summary>A button of a ButtonEdit (shown as a small button at the right of the text).</summary>
    Public Class EditorButton
        Public Event Changed As EventHandler
        Private _kind As ButtonPredefines = ButtonPredefines.Ellipsis
        Private _caption As String = ""
        Private _visible As Boolean = True
        Private _enabled As Boolean = True
        Private ReadOnly _imageOptions As New ImageOptions

        Public Sub New()
            AddHandler _imageOptions.Changed, Sub() RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Public Sub New(ByVal eKind As ButtonPredefines)
            Me.New()
            _kind = eKind
        End Sub
        Public Sub New(ByVal eKind As ButtonPredefines, ByVal sCaption As String, ByVal iWidth As Integer, ByVal bEnabled As Boolean, ByVal bVisible As Boolean, ByVal bIsLeft As Boolean, ByVal eAlign As HorzAlignment, ByVal img As Image)
            Me.New()
            _kind = eKind : _caption = sCaption : Width = iWidth : _enabled = bEnabled : _visible = bVisible : IsLeft = bIsLeft : ImageOptions.Image = img
        End Sub
        Public Sub New(ByVal eKind As ButtonPredefines, ByVal sCaption As String, ByVal iWidth As Integer, ByVal bEnabled As Boolean, ByVal bVisible As Boolean, ByVal bIsLeft As Boolean, ByVal imgOptions As Object, ByVal shortcut As Object, ByVal serializableAppearance As Object, ByVal sToolTip As String, ByVal tag As Object, ByVal superTip As Object, ByVal bEnableImageTransparency As Boolean)
            Me.New()
            _kind = eKind : _caption = sCaption : Width = iWidth : _enabled = bEnabled : _visible = bVisible : IsLeft = bIsLeft : ToolTip = sToolTip : Me.Tag = tag
            If TypeOf imgOptions Is ImageOptions Then ImageOptions.Image = CType(imgOptions, ImageOptions).Image
        End Sub

        Public Property Kind As ButtonPredefines
            Get
                Return _kind
            End Get
            Set(value As ButtonPredefines)
                _kind = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public ReadOnly Property ImageOptions As ImageOptions
            Get
                Return _imageOptions
            End Get
        End Property
        Public Property Image As Image
            Get
                Return _imageOptions.Image
            End Get
            Set(value As Image)
                _imageOptions.Image = value
            End Set
        End Property
        Public ReadOnly Property Appearance As New AppearanceObject
        Public Property Width As Integer = -1
        Friend Property IsLeft As Boolean
        Public Property ToolTip As String = ""
        Public Property Tag As Object
        Public Property Shortcut As Object
        Public Property Index As Integer

        ''' <summary>The text a plain button shows for this kind.</summary>
        Friend Function GlyphText() As String
            ' Buttons show their kind as a text character here: the caption if set, else a symbol
            ' per kind, or "..." for Ellipsis and any kind not listed. DevExpress paints skin
            ' glyph images instead.
            If _caption <> "" Then Return _caption
            Select Case _kind
                Case ButtonPredefines.Combo, ButtonPredefines.Down, ButtonPredefines.DropDown, ButtonPredefines.SpinDown : Return "▼"
                Case ButtonPredefines.Up, ButtonPredefines.SpinUp : Return "▲"
                Case ButtonPredefines.Left, ButtonPredefines.SpinLeft : Return "◄"
                Case ButtonPredefines.Right, ButtonPredefines.SpinRight : Return "►"
                Case ButtonPredefines.Close, ButtonPredefines.Delete, ButtonPredefines.Clear : Return "×"
                Case ButtonPredefines.Plus : Return "+"
                Case ButtonPredefines.Minus : Return "-"
                Case ButtonPredefines.Ok : Return "✓"
                Case ButtonPredefines.Search : Return "?"
                Case ButtonPredefines.Glyph : Return ""
                Case Else : Return "..."
            End Select
        End Function
    End Class

    Public Class EditorButtonCollection
        Inherits ObjectModel.Collection(Of EditorButton)
        Friend Event CollectionChanged As EventHandler
        ''' <summary>True while the collection holds only the buttons the editor made itself.</summary>
        Friend DefaultsOnly As Boolean
        ''' <summary>Adds the buttons; the editor's own default buttons give way to the ones a designer lists.</summary>
        Public Sub AddRange(ByVal buttons As EditorButton())
            If DefaultsOnly Then Clear()
            For Each b In buttons
                Add(b)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As EditorButton)
            MyBase.InsertItem(index, item)
            AddHandler item.Changed, AddressOf OnItemChanged
            Renumber()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            RemoveHandler Me(index).Changed, AddressOf OnItemChanged
            MyBase.RemoveItem(index)
            Renumber()
        End Sub
        Protected Overrides Sub ClearItems()
            For Each b In Me
                RemoveHandler b.Changed, AddressOf OnItemChanged
            Next
            MyBase.ClearItems()
            Renumber()
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As EditorButton)
            MyBase.SetItem(index, item)
            AddHandler item.Changed, AddressOf OnItemChanged
            Renumber()
        End Sub
        Private Sub Renumber()
            DefaultsOnly = False
            For i = 0 To Count - 1
                Me(i).Index = i
            Next
            RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Private Sub OnItemChanged(sender As Object, e As EventArgs)
            RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Items of a ComboBoxEdit (a CollectionBase, as callers cast it).</summary>
    Public Class ComboBoxItemCollection
        Inherits CollectionBase
        Friend Event CollectionChanged As EventHandler
        Private _update As Integer
        Public Function Add(ByVal item As Object) As Integer
            Return List.Add(item)
        End Function
        Public Sub AddRange(ByVal items As IEnumerable)
            BeginUpdate()
            For Each o In items
                List.Add(o)
            Next
            EndUpdate()
        End Sub
        Public Sub Insert(ByVal index As Integer, ByVal item As Object)
            List.Insert(index, item)
        End Sub
        Public Sub Remove(ByVal item As Object)
            If List.Contains(item) Then List.Remove(item)
        End Sub
        Public Function IndexOf(ByVal item As Object) As Integer
            Return List.IndexOf(item)
        End Function
        Public Function Contains(ByVal item As Object) As Boolean
            Return List.Contains(item)
        End Function
        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return List(index)
            End Get
            Set(value As Object)
                List(index) = value
            End Set
        End Property
        Public Sub BeginUpdate()
            _update += 1
        End Sub
        Public Sub EndUpdate()
            _update = Math.Max(0, _update - 1)
            Notify()
        End Sub
        Protected Overrides Sub OnInsertComplete(index As Integer, value As Object)
            Notify()
        End Sub
        Protected Overrides Sub OnRemoveComplete(index As Integer, value As Object)
            Notify()
        End Sub
        Protected Overrides Sub OnClearComplete()
            Notify()
        End Sub
        Protected Overrides Sub OnSetComplete(index As Integer, oldValue As Object, newValue As Object)
            Notify()
        End Sub
        Private Sub Notify()
            If _update = 0 Then RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>An item of a checked list or checked combo: a value, its text and its check state.</summary>
    Public Class CheckedListBoxItem
        Public Sub New()
        End Sub
        Public Sub New(ByVal oValue As Object)
            Value = oValue
        End Sub
        Public Sub New(ByVal oValue As Object, ByVal bChecked As Boolean)
            Value = oValue : CheckState = If(bChecked, CheckState.Checked, CheckState.Unchecked)
        End Sub
        Public Sub New(ByVal oValue As Object, ByVal sDescription As String)
            Value = oValue : Description = sDescription
        End Sub
        Public Sub New(ByVal oValue As Object, ByVal sDescription As String, ByVal eState As CheckState)
            Value = oValue : Description = sDescription : CheckState = eState
        End Sub
        Public Sub New(ByVal oValue As Object, ByVal eState As CheckState)
            Value = oValue : CheckState = eState
        End Sub
        Public Sub New(ByVal oValue As Object, ByVal sDescription As String, ByVal eState As CheckState, ByVal bEnabled As Boolean)
            Value = oValue : Description = sDescription : CheckState = eState : Enabled = bEnabled
        End Sub
        Public Property Value As Object
        Public Property Description As String
        Public Property CheckState As CheckState
        Public Property Enabled As Boolean = True
        Public Property Tag As Object
        Public Property Checked As Boolean
            Get
                Return CheckState = CheckState.Checked
            End Get
            Set(value As Boolean)
                CheckState = If(value, CheckState.Checked, CheckState.Unchecked)
            End Set
        End Property
        ''' <summary>A field of the row the item holds as its Value (callers index checked items by field name).</summary>
        Default Public ReadOnly Property Item(ByVal sFieldName As String) As Object
            Get
                If TypeOf Value Is DataRowView Then Return CType(Value, DataRowView)(sFieldName)
                If TypeOf Value Is DataRow Then Return CType(Value, DataRow)(sFieldName)
                If Value Is Nothing Then Return Nothing
                Dim pd = TypeDescriptor.GetProperties(Value).Find(sFieldName, True)
                Return If(pd Is Nothing, Nothing, pd.GetValue(Value))
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Description), Convert.ToString(Value), Description)
        End Function
    End Class

    Public Class CheckedListBoxItemCollection
        Inherits ObjectModel.Collection(Of CheckedListBoxItem)
        Friend Event CollectionChanged As EventHandler
        Public Overloads Sub Add(ByVal oValue As Object)
            If TypeOf oValue Is CheckedListBoxItem Then MyBase.Add(CType(oValue, CheckedListBoxItem)) Else MyBase.Add(New CheckedListBoxItem(oValue))
        End Sub
        Public Overloads Sub Add(ByVal oValue As Object, ByVal bChecked As Boolean)
            MyBase.Add(New CheckedListBoxItem(oValue, bChecked))
        End Sub
        Public Overloads Sub Add(ByVal oValue As Object, ByVal sDescription As String)
            MyBase.Add(New CheckedListBoxItem(oValue, sDescription))
        End Sub
        Public Overloads Sub Add(ByVal oValue As Object, ByVal sDescription As String, ByVal eState As CheckState, ByVal bEnabled As Boolean)
            MyBase.Add(New CheckedListBoxItem(oValue, sDescription, eState, bEnabled))
        End Sub
        Public Overloads Sub Add(ByVal oValue As Object, ByVal eState As CheckState, ByVal bEnabled As Boolean)
            MyBase.Add(New CheckedListBoxItem(oValue, Nothing, eState, bEnabled))
        End Sub
        Public Sub AddRange(ByVal items As CheckedListBoxItem())
            For Each i In items
                MyBase.Add(i)
            Next
        End Sub
        ''' <summary>
        ''' BeginUpdate has an empty body in this stub, so each Add made before EndUpdate still
        ''' raises CollectionChanged. In DevExpress, BeginUpdate holds change notifications until
        ''' EndUpdate.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Default Public Overloads ReadOnly Property Item(ByVal oValue As Object) As CheckedListBoxItem
            Get
                If TypeOf oValue Is Integer Then Return MyBase.Item(CInt(oValue))
                Return Me.FirstOrDefault(Function(i) Object.Equals(i.Value, oValue))
            End Get
        End Property
        Protected Overrides Sub InsertItem(index As Integer, item As CheckedListBoxItem)
            MyBase.InsertItem(index, item) : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class LookUpColumnInfo
        Public Sub New()
        End Sub
        Public Sub New(ByVal sFieldName As String)
            FieldName = sFieldName : Caption = sFieldName
        End Sub
        Public Sub New(ByVal sFieldName As String, ByVal sCaption As String)
            FieldName = sFieldName : Caption = sCaption
        End Sub
        Public Sub New(ByVal sFieldName As String, ByVal sCaption As String, ByVal iWidth As Integer)
            FieldName = sFieldName : Caption = sCaption : Width = iWidth
        End Sub
        Public Property FieldName As String
        Public Property Caption As String
        Public Property Width As Integer = 20
        Public Property Visible As Boolean = True
        Public Property FormatString As String
        Public Property FormatType As FormatType
    End Class

    Public Class LookUpColumnInfoCollection
        Inherits ObjectModel.Collection(Of LookUpColumnInfo)
        Public Sub AddRange(ByVal cols As LookUpColumnInfo())
            For Each c In cols
                Add(c)
            Next
        End Sub
        Default Public Overloads ReadOnly Property Item(ByVal sFieldName As String) As LookUpColumnInfo
            Get
                Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, sFieldName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>Settings of an editor (its Properties) or of a grid column's in-place editor; Changed tells the owning editor to apply them.</summary>
    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize
        Friend Event PropertiesChanged As EventHandler
        Private ReadOnly _appearance As New AppearanceObject
        Private _readOnly As Boolean
        Private _suspend As Integer

        Public Sub New()
            AddHandler _appearance.Changed, Sub() OnChanged()
        End Sub

        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property BorderStyle As BorderStyles
        Public Property NullText As String = ""
        Public Property ExportMode As Integer
        Public ReadOnly Property DisplayFormat As New FormatInfo
        Public ReadOnly Property EditFormat As New FormatInfo
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Friend Property OwnerEdit As Control

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                If _readOnly <> value Then _readOnly = value : OnChanged()
            End Set
        End Property

        Public Event KeyDown As KeyEventHandler
        Public Event Click As EventHandler

        Friend Function GetDisplayText(ByVal val As Object) As String
            Return DisplayFormat.GetDisplayText(val)
        End Function

        Public Sub BeginUpdate()
            _suspend += 1
        End Sub
        Public Sub EndUpdate()
            _suspend = Math.Max(0, _suspend - 1)
            OnChanged()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub
        Friend Sub OnChanged()
            If _suspend = 0 Then RaiseEvent PropertiesChanged(Me, EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' Assign copies only ReadOnly, the appearance, NullText and the display format here;
        ''' subclasses other than the combo box add nothing, so mask, MaxLength, buttons and edit
        ''' format stay as they were. DevExpress's Assign copies the source item's other settings as
        ''' well.
        ''' </summary>
        Public Overridable Sub Assign(ByVal item As RepositoryItem)
            If item Is Nothing Then Exit Sub
            _readOnly = item._readOnly
            _appearance.Assign(item._appearance)
            NullText = item.NullText
            DisplayFormat.FormatType = item.DisplayFormat.FormatType : DisplayFormat.FormatString = item.DisplayFormat.FormatString
            OnChanged()
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Private _maxLength As Integer
        Private _password As Char = ChrW(0)
        Private _sysPassword As Boolean
        Private _casing As CharacterCasing = CharacterCasing.Normal
        Private ReadOnly _mask As New Mask.MaskProperties

        Public Sub New()
            AddHandler _mask.Changed, Sub() OnChanged()
        End Sub
        Public ReadOnly Property Mask As Mask.MaskProperties
            Get
                Return _mask
            End Get
        End Property
        Public ReadOnly Property MaskSettings As Mask.MaskSettings
            Get
                If _maskSettings Is Nothing Then _maskSettings = New Mask.MaskSettings(_mask)
                Return _maskSettings
            End Get
        End Property
        Private _maskSettings As Mask.MaskSettings
        Public Property MaxLength As Integer
            Get
                Return _maxLength
            End Get
            Set(value As Integer)
                _maxLength = value : OnChanged()
            End Set
        End Property
        Public Property PasswordChar As Char
            Get
                Return _password
            End Get
            Set(value As Char)
                _password = value : OnChanged()
            End Set
        End Property
        Public Property UseSystemPasswordChar As Boolean
            Get
                Return _sysPassword
            End Get
            Set(value As Boolean)
                _sysPassword = value : OnChanged()
            End Set
        End Property
        Friend Property CharacterCasing As CharacterCasing
            Get
                Return _casing
            End Get
            Set(value As CharacterCasing)
                _casing = value : OnChanged()
            End Set
        End Property
        Public Property HideSelection As Boolean = True
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
        Private _scroll As ScrollBars = ScrollBars.Vertical
        Private _wrap As Boolean = True
        Public Property ScrollBars As ScrollBars
            Get
                Return _scroll
            End Get
            Set(value As ScrollBars)
                _scroll = value : OnChanged()
            End Set
        End Property
        Public Property WordWrap As Boolean
            Get
                Return _wrap
            End Get
            Set(value As Boolean)
                _wrap = value : OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Private ReadOnly _buttons As New EditorButtonCollection
        Private _style As TextEditStyles = TextEditStyles.Standard

        Public Sub New()
            _buttons.Add(New EditorButton(DefaultButtonKind))
            _buttons.DefaultsOnly = True
            AddHandler _buttons.CollectionChanged, Sub() OnChanged()
        End Sub
        Protected Overridable ReadOnly Property DefaultButtonKind As ButtonPredefines
            Get
                Return ButtonPredefines.Ellipsis
            End Get
        End Property
        Public ReadOnly Property Buttons As EditorButtonCollection
            Get
                Return _buttons
            End Get
        End Property
        Public Property TextEditStyle As TextEditStyles
            Get
                Return _style
            End Get
            Set(value As TextEditStyles)
                _style = value : OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemPopupBase
        Inherits RepositoryItemButtonEdit
        Protected Overrides ReadOnly Property DefaultButtonKind As ButtonPredefines
            Get
                Return ButtonPredefines.Combo
            End Get
        End Property
        Friend Property ShowDropDown As ShowDropDown = ShowDropDown.SingleClick
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemPopupBase
        Private ReadOnly _items As New ComboBoxItemCollection
        Public Sub New()
            AddHandler _items.CollectionChanged, Sub() OnChanged()
        End Sub
        Public ReadOnly Property Items As ComboBoxItemCollection
            Get
                Return _items
            End Get
        End Property
        Public Property DropDownRows As Integer = 7
        Public Property Sorted As Boolean
        Public Overrides Sub Assign(item As RepositoryItem)
            MyBase.Assign(item)
            If TypeOf item Is RepositoryItemComboBox Then
                _items.Clear()
                _items.AddRange(CType(item, RepositoryItemComboBox).Items.Cast(Of Object).ToList())
                TextEditStyle = CType(item, RepositoryItemComboBox).TextEditStyle
            End If
        End Sub
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemPopupBase
        Public Property MinValue As DateTime = DateTime.MinValue
        Public Property MaxValue As DateTime = DateTime.MaxValue
        Public Property MaxDate As DateTime
            Get
                Return MaxValue
            End Get
            Set(value As DateTime)
                MaxValue = value
            End Set
        End Property
        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit
        Friend Function FormatString() As String
            If Mask.UseMaskAsDisplayFormat AndAlso Mask.EditMask <> "" Then Return Mask.EditMask
            If DisplayFormat.FormatString <> "" Then Return DisplayFormat.FormatString
            If Mask.EditMask <> "" AndAlso (Mask.MaskType = XtraEditors.Mask.MaskType.DateTime OrElse Mask.MaskType = XtraEditors.Mask.MaskType.None) Then Return Mask.EditMask
            Return "d"
        End Function
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
        Protected Overrides ReadOnly Property DefaultButtonKind As ButtonPredefines
            Get
                Return ButtonPredefines.SpinUp
            End Get
        End Property
        Friend Function FormatString() As String
            If Mask.EditMask <> "" Then Return Mask.EditMask
            If DisplayFormat.FormatString <> "" Then Return DisplayFormat.FormatString
            Return "HH:mm"
        End Function
    End Class

    Public Class RepositoryItemLookUpEditBase
        Inherits RepositoryItemPopupBase
        Private _ds As Object
        Private _display As String = ""
        Private _value As String = ""
        Public Property DataSource As Object
            Get
                Return _ds
            End Get
            Set(value As Object)
                _ds = value : OnChanged()
            End Set
        End Property
        Public Property DisplayMember As String
            Get
                Return _display
            End Get
            Set(value As String)
                _display = If(value, "") : OnChanged()
            End Set
        End Property
        Public Property ValueMember As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = If(value, "") : OnChanged()
            End Set
        End Property
        Public Property ShowFooter As Boolean
        Public Property DropDownRows As Integer = 7

        ''' <summary>The rows of the data source as a list.</summary>
        Friend Function GetRows() As IList
            Dim ds = _ds
            If TypeOf ds Is DataSet AndAlso CType(ds, DataSet).Tables.Count > 0 Then ds = CType(ds, DataSet).Tables(0)
            If TypeOf ds Is DataTable Then ds = CType(ds, DataTable).DefaultView
            If TypeOf ds Is BindingSource Then ds = CType(ds, BindingSource).List
            If TypeOf ds Is IList Then Return CType(ds, IList)
            If TypeOf ds Is IListSource Then Return CType(ds, IListSource).GetList()
            If TypeOf ds Is IEnumerable Then Return CType(ds, IEnumerable).Cast(Of Object)().ToList()
            Return New List(Of Object)
        End Function
        Friend Shared Function GetField(ByVal row As Object, ByVal sField As String) As Object
            If row Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(sField) Then Return row
            If TypeOf row Is DataRowView Then
                Dim drv = CType(row, DataRowView)
                If drv.Row.Table.Columns.Contains(sField) Then Return drv(sField)
                Return Nothing
            End If
            If TypeOf row Is DataRow Then
                Dim dr = CType(row, DataRow)
                If dr.Table.Columns.Contains(sField) Then Return dr(sField)
                Return Nothing
            End If
            Dim pd = TypeDescriptor.GetProperties(row).Find(sField, True)
            If pd IsNot Nothing Then Return pd.GetValue(row)
            Return Nothing
        End Function
        Friend Function GetDataSourceValue(ByVal sFieldName As String, ByVal iRowIndex As Integer) As Object
            Dim rows = GetRows()
            If iRowIndex < 0 OrElse iRowIndex >= rows.Count Then Return Nothing
            Return GetField(rows(iRowIndex), sFieldName)
        End Function
        Public Function GetDataSourceRowIndex(ByVal sFieldName As String, ByVal oValue As Object) As Integer
            Dim rows = GetRows()
            For i = 0 To rows.Count - 1
                If ValuesEqual(GetField(rows(i), sFieldName), oValue) Then Return i
            Next
            Return -1
        End Function
        Friend Function GetDisplayValueByKeyValue(ByVal oKey As Object) As Object
            Dim i = GetDataSourceRowIndex(ValueMember, oKey)
            If i < 0 Then Return Nothing
            Return GetDataSourceValue(DisplayMember, i)
        End Function
        Friend Shared Function ValuesEqual(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse IsDBNull(a) Then Return b Is Nothing OrElse IsDBNull(b)
            If b Is Nothing OrElse IsDBNull(b) Then Return False
            If Object.Equals(a, b) Then Return True
            If IsNumeric(a) AndAlso IsNumeric(b) Then Return CDec(a) = CDec(b)
            Return String.Equals(Convert.ToString(a), Convert.ToString(b))
        End Function
    End Class

    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItemLookUpEditBase
        Public ReadOnly Property Columns As New LookUpColumnInfoCollection
        Friend Sub PopulateColumns()
            Columns.Clear()
            Dim rows = GetRows()
            ' Columns are built only when the rows come back as a DataView, that is from a
            ' DataSet, DataTable or a BindingSource over one. DevExpress's PopulateColumns also
            ' builds columns from the properties of other list sources.
            If TypeOf rows Is DataView Then
                For Each c As DataColumn In CType(rows, DataView).Table.Columns
                    Columns.Add(New LookUpColumnInfo(c.ColumnName))
                Next
            End If
        End Sub
        ''' <summary>
        ''' ForceInitialize has an empty body here, while in DevExpress it completes the item's
        ''' initialization at once.
        ''' </summary>
        Public Sub ForceInitialize()
        End Sub
    End Class

    Public Class RepositoryItemCheckedComboBoxEdit
        Inherits RepositoryItemPopupBase
        Private ReadOnly _items As New CheckedListBoxItemCollection
        Public Sub New()
            AddHandler _items.CollectionChanged, Sub() OnChanged()
        End Sub
        Public ReadOnly Property Items As CheckedListBoxItemCollection
            Get
                Return _items
            End Get
        End Property
        Friend Property SeparatorChar As Char = ","c
        Public Property DropDownRows As Integer = 7
        Public Property DataSource As Object
        Public Property DisplayMember As String = ""
        Public Property ValueMember As String = ""
        Public Property EditValueType As EditValueTypeCollection = EditValueTypeCollection.CSV
        ''' <summary>Fills Items from DataSource, DisplayMember and ValueMember.</summary>
        Friend Sub SyncItemsFromDataSource()
            If DataSource Is Nothing Then Exit Sub
            Dim riSource As New RepositoryItemLookUpEditBase With {.DataSource = DataSource}
            _items.Clear()
            For Each r In riSource.GetRows()
                _items.Add(New CheckedListBoxItem(RepositoryItemLookUpEditBase.GetField(r, ValueMember), Convert.ToString(RepositoryItemLookUpEditBase.GetField(r, DisplayMember))))
            Next
        End Sub
    End Class

    Public Enum EditValueTypeCollection
        CSV = 0
        List = 1
    End Enum

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Private _caption As String = ""
        Private ReadOnly _cbOptions As New CheckBoxOptions
        Private _radioIndex As Integer = -1
        Public Sub New()
            AddHandler _cbOptions.Changed, Sub() OnChanged()
        End Sub
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "") : OnChanged()
            End Set
        End Property
        Public ReadOnly Property CheckBoxOptions As CheckBoxOptions
            Get
                Return _cbOptions
            End Get
        End Property
        Friend Property RadioGroupIndex As Integer
            Get
                Return _radioIndex
            End Get
            Set(value As Integer)
                _radioIndex = value : OnChanged()
            End Set
        End Property
        ''' <summary>Raised by a grid cell of this editor when its box is ticked or cleared (sender is a CheckEdit with the new state).</summary>
        Public Event CheckedChanged As EventHandler
        Friend Sub RaiseCheckedChanged(ByVal editor As Object)
            RaiseEvent CheckedChanged(editor, EventArgs.Empty)
        End Sub
        Public Property ValueChecked As Object = True
        Public Property ValueUnchecked As Object = False
        Public Property ValueGrayed As Object = Nothing
        Public Property AllowGrayed As Boolean
        Public Property GlyphAlignment As HorzAlignment
        Public Property GlyphVerticalAlignment As VertAlignment
        Public Property ImageOptions As New ImageOptions
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem
        Private _mode As PictureSizeMode = PictureSizeMode.Clip
        Public Property SizeMode As PictureSizeMode
            Get
                Return _mode
            End Get
            Set(value As PictureSizeMode)
                _mode = value : OnChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem
        Private _min As Integer = 0, _max As Integer = 100, _step As Integer = 10
        Public Property Minimum As Integer
            Get
                Return _min
            End Get
            Set(value As Integer)
                _min = value : OnChanged()
            End Set
        End Property
        Public Property Maximum As Integer
            Get
                Return _max
            End Get
            Set(value As Integer)
                _max = value : OnChanged()
            End Set
        End Property
        Public Property [Step] As Integer
            Get
                Return _step
            End Get
            Set(value As Integer)
                _step = value : OnChanged()
            End Set
        End Property
    End Class

    ''' <summary>The grid's list of in-place editors (GridControl.RepositoryItems).</summary>
    Public Class RepositoryItemCollection
        Inherits ObjectModel.Collection(Of RepositoryItem)
        Public Sub AddRange(ByVal items As RepositoryItem())
            For Each i In items
                If Not Contains(i) Then Add(i)
            Next
        End Sub
    End Class

End Namespace
