' Stand-in for DevExpress on plain Windows Forms: DevExpress.Utils, DevExpress.Data and DevExpress.LookAndFeel
' (appearance objects, alignments, image collections, the table panel), with only the members the project calls.

Namespace DevExpress.Utils

    Public Enum HorzAlignment
        [Default] = 0
        Near = 1
        Center = 2
        Far = 3
    End Enum

    Public Enum VertAlignment
        [Default] = 0
        Top = 1
        Center = 2
        Bottom = 3
    End Enum

    Public Enum WordWrap
        [Default] = 0
        Wrap = 1
        NoWrap = 2
    End Enum

    Public Enum Trimming
        [Default] = 0
        None = 1
        Character = 2
        Word = 3
        EllipsisCharacter = 4
        EllipsisWord = 5
        EllipsisPath = 6
    End Enum

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    Public Enum FormatType
        None = 0
        Numeric = 1
        DateTime = 2
        Custom = 3
    End Enum

    Public Enum GroupStyle
        [Default] = 0
        Title = 1
        Card = 2
        Light = 3
    End Enum

    Public Enum Locations
        [Default] = 0
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
    End Enum

    ''' <summary>Display format of an editor or a grid column: FormatType and FormatString applied with String.Format.</summary>
    Public Class FormatInfo
        Public Property FormatType As FormatType = FormatType.None
        Public Property FormatString As String = ""

        Public Function GetDisplayText(ByVal val As Object) As String
            If val Is Nothing OrElse IsDBNull(val) Then Return ""
            If FormatString = "" OrElse FormatType = FormatType.None Then Return Convert.ToString(val)
            Try
                If FormatString.Contains("{") Then Return String.Format(FormatString, val)
                If TypeOf val Is IFormattable Then Return CType(val, IFormattable).ToString(FormatString, Nothing)
                If FormatType = FormatType.Numeric AndAlso IsNumeric(val) Then Return CDec(val).ToString(FormatString)
                If FormatType = FormatType.DateTime AndAlso IsDate(val) Then Return CDate(val).ToString(FormatString)
            Catch
            End Try
            Return Convert.ToString(val)
        End Function
    End Class

    Public Class TextOptions
        Friend Owner As AppearanceObject
        Private _h As HorzAlignment, _v As VertAlignment, _w As WordWrap, _t As Trimming
        Public Property HAlignment As HorzAlignment
            Get
                Return _h
            End Get
            Set(value As HorzAlignment)
                _h = value : Notify()
            End Set
        End Property
        Public Property VAlignment As VertAlignment
            Get
                Return _v
            End Get
            Set(value As VertAlignment)
                _v = value : Notify()
            End Set
        End Property
        Public Property WordWrap As WordWrap
            Get
                Return _w
            End Get
            Set(value As WordWrap)
                _w = value : Notify()
            End Set
        End Property
        Public Property Trimming As Trimming
            Get
                Return _t
            End Get
            Set(value As Trimming)
                _t = value : Notify()
            End Set
        End Property
        Private Sub Notify()
            If Owner IsNot Nothing Then Owner.Options.UseTextOptions = True : Owner.RaiseChanged()
        End Sub

        ''' <summary>The WinForms ContentAlignment these options stand for.</summary>
        Friend Function ToContentAlignment(ByVal eDefault As ContentAlignment) As ContentAlignment
            Dim iCol As Integer, iRow As Integer
            Select Case _h
                Case HorzAlignment.Near : iCol = 0
                Case HorzAlignment.Center : iCol = 1
                Case HorzAlignment.Far : iCol = 2
                Case Else
                    iCol = If(eDefault = ContentAlignment.TopCenter OrElse eDefault = ContentAlignment.MiddleCenter OrElse eDefault = ContentAlignment.BottomCenter, 1,
                              If(eDefault = ContentAlignment.TopRight OrElse eDefault = ContentAlignment.MiddleRight OrElse eDefault = ContentAlignment.BottomRight, 2, 0))
            End Select
            Select Case _v
                Case VertAlignment.Top : iRow = 0
                Case VertAlignment.Center : iRow = 1
                Case VertAlignment.Bottom : iRow = 2
                Case Else : iRow = If(eDefault < ContentAlignment.MiddleLeft, 0, If(eDefault < ContentAlignment.BottomLeft, 1, 2))
            End Select
            Return CType(1 << (iRow * 4 + iCol), ContentAlignment)
        End Function

        Friend Function ToHorizontalAlignment() As HorizontalAlignment
            Select Case _h
                Case HorzAlignment.Center : Return HorizontalAlignment.Center
                Case HorzAlignment.Far : Return HorizontalAlignment.Right
                Case Else : Return HorizontalAlignment.Left
            End Select
        End Function
    End Class

    Public Class AppearanceOptions
        Friend Owner As AppearanceObject
        Private _font, _back, _fore, _text As Boolean
        Public Property UseFont As Boolean
            Get
                Return _font
            End Get
            Set(value As Boolean)
                _font = value : Notify()
            End Set
        End Property
        Public Property UseBackColor As Boolean
            Get
                Return _back
            End Get
            Set(value As Boolean)
                _back = value : Notify()
            End Set
        End Property
        Public Property UseForeColor As Boolean
            Get
                Return _fore
            End Get
            Set(value As Boolean)
                _fore = value : Notify()
            End Set
        End Property
        Public Property UseTextOptions As Boolean
            Get
                Return _text
            End Get
            Set(value As Boolean)
                _text = value : Notify()
            End Set
        End Property
        Private Sub Notify()
            If Owner IsNot Nothing Then Owner.RaiseChanged()
        End Sub
    End Class

    ''' <summary>Colours, font and text options of a control or of a part of it; Changed tells the owner to apply them.</summary>
    Public Class AppearanceObject
        Private _back As Color = Color.Empty, _back2 As Color = Color.Empty, _fore As Color = Color.Empty
        Private _font As Font
        Private _options As New AppearanceOptions
        Private _text As New TextOptions
        Private _suspend As Integer
        Public Event Changed As EventHandler

        Public Sub New()
            _options.Owner = Me
            _text.Owner = Me
        End Sub

        Public Property BackColor As Color
            Get
                Return _back
            End Get
            Set(value As Color)
                _back = value : _options.UseBackColor = Not value.IsEmpty
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return _fore
            End Get
            Set(value As Color)
                _fore = value : _options.UseForeColor = Not value.IsEmpty
            End Set
        End Property
        Public Property Font As Font
            Get
                Return If(_font, Control.DefaultFont)
            End Get
            Set(value As Font)
                _font = value : _options.UseFont = value IsNot Nothing
            End Set
        End Property
        Public Property FontStyleDelta As FontStyle
        Public Property Image As Image
        Public ReadOnly Property Options As AppearanceOptions
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property TextOptions As TextOptions
            Get
                Return _text
            End Get
        End Property
        Public Property HAlignment As HorzAlignment
            Get
                Return _text.HAlignment
            End Get
            Set(value As HorzAlignment)
                _text.HAlignment = value
            End Set
        End Property

        Public Sub BeginUpdate()
            _suspend += 1
        End Sub
        Public Sub EndUpdate()
            _suspend = Math.Max(0, _suspend - 1)
            RaiseChanged()
        End Sub
        Public Sub Reset()
            _back = Color.Empty : _back2 = Color.Empty : _fore = Color.Empty : _font = Nothing
            _options = New AppearanceOptions With {.Owner = Me}
            _text = New TextOptions With {.Owner = Me}
            RaiseChanged()
        End Sub
        ''' <summary>
        ''' This Assign leaves Trimming, FontStyleDelta and Image as they were and copies only the
        ''' colours, the font, the four Use flags and three text options, while the DevExpress
        ''' Assign copies every appearance setting of the source.
        ''' </summary>
        Public Sub Assign(ByVal source As AppearanceObject)
            If source Is Nothing Then Exit Sub
            BeginUpdate()
            _back = source._back : _back2 = source._back2 : _fore = source._fore : _font = source._font
            _options.UseBackColor = source.Options.UseBackColor : _options.UseForeColor = source.Options.UseForeColor
            _options.UseFont = source.Options.UseFont : _options.UseTextOptions = source.Options.UseTextOptions
            _text.HAlignment = source.TextOptions.HAlignment : _text.VAlignment = source.TextOptions.VAlignment
            _text.WordWrap = source.TextOptions.WordWrap
            EndUpdate()
        End Sub
        Friend Sub RaiseChanged()
            If _suspend = 0 Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Puts the colours and font that are in use onto a WinForms control.</summary>
        Friend Sub ApplyTo(ByVal ctl As Control)
            If ctl Is Nothing Then Exit Sub
            If _options.UseBackColor AndAlso Not _back.IsEmpty Then ctl.BackColor = _back
            If _options.UseForeColor AndAlso Not _fore.IsEmpty Then ctl.ForeColor = _fore
            If _options.UseFont AndAlso _font IsNot Nothing Then ctl.Font = _font
        End Sub
    End Class

    ''' <summary>Images of controls and buttons, set by the designers.</summary>
    Public Class ImageOptions
        Public Event Changed As EventHandler
        Private _image As Image
        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property ImageIndex As Integer = -1
        Public Property ImageList As Object
        Public Property ImageToTextAlignment As DevExpress.XtraEditors.ImageAlignToText
        Public Property Location As DevExpress.XtraEditors.ImageLocation
    End Class

    ''' <summary>An indexed list of images (the ImageList of the tree lists and buttons).</summary>
    Public Class ImageCollection
        Inherits Component
        Private ReadOnly _list As New ImageList With {.ColorDepth = ColorDepth.Depth32Bit}

        Public Property ImageSize As Size
            Get
                Return _list.ImageSize
            End Get
            Set(value As Size)
                _list.ImageSize = value
            End Set
        End Property
        Public Property TransparentColor As Color
            Get
                Return _list.TransparentColor
            End Get
            Set(value As Color)
                _list.TransparentColor = value
            End Set
        End Property
        Public ReadOnly Property Images As ImageList.ImageCollection
            Get
                Return _list.Images
            End Get
        End Property
        Public ReadOnly Property ImageList As ImageList
            Get
                Return _list
            End Get
        End Property
        Public Property ImageStream As ImageListStreamer
            Get
                Return _list.ImageStream
            End Get
            Set(value As ImageListStreamer)
                If value IsNot Nothing Then _list.ImageStream = value
            End Set
        End Property
        Public Sub SetKeyName(ByVal iIndex As Integer, ByVal sName As String)
            _list.Images.SetKeyName(iIndex, sName)
        End Sub
        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As Image
            Get
                Return _list.Images(iIndex)
            End Get
        End Property
        Public Sub Clear()
            _list.Images.Clear()
        End Sub
    End Class

End Namespace

Namespace DevExpress.Utils.Layout

    Public Enum TablePanelEntityStyle
        [Default] = 0
        Absolute = 1
        Relative = 2
        AutoSize = 3
    End Enum

    Public Class TablePanelColumn
        Public Sub New()
        End Sub
        Public Sub New(ByVal eStyle As TablePanelEntityStyle, ByVal sngWidth As Single)
            Style = eStyle : Width = sngWidth
        End Sub
        Public Property Style As TablePanelEntityStyle = TablePanelEntityStyle.Relative
        Public Property Width As Single = 1
        Public Property Visible As Boolean = True
    End Class

    Public Class TablePanelRow
        Public Sub New()
        End Sub
        Public Sub New(ByVal eStyle As TablePanelEntityStyle, ByVal sngHeight As Single)
            Style = eStyle : Height = sngHeight
        End Sub
        Public Property Style As TablePanelEntityStyle = TablePanelEntityStyle.Absolute
        Public Property Height As Single = 26
        Public Property Visible As Boolean = True
    End Class

    ''' <summary>A grid of cells laid out over a TableLayoutPanel.</summary>
    Public Class TablePanel
        Inherits TableLayoutPanel
        Implements ISupportInitialize
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout()
        End Sub

        ''' <summary>
        ''' Only Add and AddRange on these collections rebuild the underlying ColumnStyles and
        ''' RowStyles; Remove, Clear, Insert or a later change to a column's Width or Style leaves
        ''' the layout as it was until the next Add, whereas the DevExpress TablePanel relays itself
        ''' out on such changes.
        ''' </summary>
        Public Class ColumnCollection
            Inherits List(Of TablePanelColumn)
            Friend Owner As TablePanel
            Public Overloads Sub AddRange(ByVal cols As TablePanelColumn())
                MyBase.AddRange(cols) : Owner.ApplyLayout()
            End Sub
            Public Overloads Sub Add(ByVal col As TablePanelColumn)
                MyBase.Add(col) : Owner.ApplyLayout()
            End Sub
        End Class
        Public Class RowCollection
            Inherits List(Of TablePanelRow)
            Friend Owner As TablePanel
            Public Overloads Sub AddRange(ByVal rows As TablePanelRow())
                MyBase.AddRange(rows) : Owner.ApplyLayout()
            End Sub
            Public Overloads Sub Add(ByVal row As TablePanelRow)
                MyBase.Add(row) : Owner.ApplyLayout()
            End Sub
        End Class

        Private ReadOnly _cols As New ColumnCollection With {.Owner = Me}
        Private ReadOnly _rows As New RowCollection With {.Owner = Me}

        Public Shadows ReadOnly Property Columns As ColumnCollection
            Get
                Return _cols
            End Get
        End Property
        Public Shadows ReadOnly Property Rows As RowCollection
            Get
                Return _rows
            End Get
        End Property

        ''' <summary>
        ''' The Visible flag of columns and rows is never read here, so a column or row set
        ''' invisible still takes its space, unlike DevExpress, where it is hidden. A column with
        ''' Default style becomes a Percent column, but a row with Default style becomes an Absolute
        ''' row, so a row built with New TablePanelRow() is 26 pixels high.
        ''' </summary>
        Friend Sub ApplyLayout()
            MyBase.ColumnStyles.Clear()
            MyBase.ColumnCount = Math.Max(1, _cols.Count)
            For Each c In _cols
                MyBase.ColumnStyles.Add(New ColumnStyle(If(c.Style = TablePanelEntityStyle.Absolute, SizeType.Absolute, If(c.Style = TablePanelEntityStyle.AutoSize, SizeType.AutoSize, SizeType.Percent)), c.Width))
            Next
            MyBase.RowStyles.Clear()
            MyBase.RowCount = Math.Max(1, _rows.Count)
            For Each r In _rows
                MyBase.RowStyles.Add(New RowStyle(If(r.Style = TablePanelEntityStyle.Relative, SizeType.Percent, If(r.Style = TablePanelEntityStyle.AutoSize, SizeType.AutoSize, SizeType.Absolute)), r.Height))
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.Data

    Public Enum SummaryItemType
        Sum = 0
        Min = 1
        Max = 2
        Count = 3
        Average = 4
        Custom = 5
        None = 6
    End Enum

    Public Enum ColumnSortOrder
        None = 0
        Ascending = 1
        Descending = 2
    End Enum

End Namespace

Namespace DevExpress.LookAndFeel

    Public Enum LookAndFeelStyle
        Flat = 0
        UltraFlat = 1
        Style3D = 2
        Office2003 = 3
        Skin = 4
    End Enum

    ''' <summary>The look-and-feel settings; plain Windows Forms has one look, so these are only held.</summary>
    Public Class UserLookAndFeel
        Private Shared ReadOnly _default As New UserLookAndFeel
        Public Shared ReadOnly Property [Default] As UserLookAndFeel
            Get
                Return _default
            End Get
        End Property
        Public Property SkinName As String = "Office 2019 Colorful"
        Public Property UseDefaultLookAndFeel As Boolean = True
        Public Property UseWindowsXPTheme As Boolean
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
    End Class

End Namespace
