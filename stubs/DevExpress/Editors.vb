' Stand-in for DevExpress on plain Windows Forms: the DevExpress.XtraEditors editors and containers.
' Each editor is a plain Windows Forms control (TextEdit a TextBox, CheckEdit a CheckBox, ...) that shows and edits its
' EditValue and raises the events its callers handle; only the members the project calls are here.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors

    Public Enum ImageAlignToText
        None = 0
        LeftTop = 1
        LeftCenter = 2
        LeftBottom = 3
        RightTop = 4
        RightCenter = 5
        RightBottom = 6
        TopLeft = 7
        TopCenter = 8
        TopRight = 9
        BottomLeft = 10
        BottomCenter = 11
        BottomRight = 12
    End Enum

    Public Enum ImageLocation
        [Default] = 0
        TopCenter = 1
        TopLeft = 2
        TopRight = 3
        MiddleCenter = 4
        MiddleLeft = 5
        MiddleRight = 6
        BottomCenter = 7
        BottomLeft = 8
        BottomRight = 9
    End Enum

    Public Enum LabelAutoSizeMode
        [Default] = 0
        None = 1
        Horizontal = 2
        Vertical = 3
    End Enum

    Public Enum SplitCollapsePanel
        None = 0
        Panel1 = 1
        Panel2 = 2
    End Enum

    Friend Enum SplitFixedPanel
        None = 0
        Panel1 = 1
        Panel2 = 2
    End Enum

    Friend Module EditHelper
        Friend Function ToFormsBorder(ByVal e As BorderStyles) As BorderStyle
            Select Case e
                Case BorderStyles.NoBorder, BorderStyles.Default : Return BorderStyle.None
                Case BorderStyles.Style3D : Return BorderStyle.Fixed3D
                Case Else : Return BorderStyle.FixedSingle
            End Select
        End Function
        Friend Sub ApplyImageLocation(ByVal btn As ButtonBase, ByVal e As ImageLocation)
            Select Case e
                Case ImageLocation.TopCenter, ImageLocation.TopLeft, ImageLocation.TopRight
                    btn.ImageAlign = ContentAlignment.TopCenter : btn.TextImageRelation = TextImageRelation.ImageAboveText
                Case ImageLocation.BottomCenter, ImageLocation.BottomLeft, ImageLocation.BottomRight
                    btn.ImageAlign = ContentAlignment.BottomCenter : btn.TextImageRelation = TextImageRelation.TextAboveImage
                Case ImageLocation.MiddleLeft
                    btn.ImageAlign = ContentAlignment.MiddleLeft : btn.TextImageRelation = TextImageRelation.ImageBeforeText
                Case ImageLocation.MiddleRight
                    btn.ImageAlign = ContentAlignment.MiddleRight : btn.TextImageRelation = TextImageRelation.TextBeforeImage
                Case ImageLocation.MiddleCenter
                    btn.ImageAlign = ContentAlignment.MiddleCenter : btn.TextImageRelation = TextImageRelation.Overlay
            End Select
        End Sub
        Friend Function ImageAlignFromText(ByVal e As ImageAlignToText) As ContentAlignment
            Select Case e
                Case ImageAlignToText.LeftTop : Return ContentAlignment.TopLeft
                Case ImageAlignToText.LeftBottom : Return ContentAlignment.BottomLeft
                Case ImageAlignToText.RightTop : Return ContentAlignment.TopRight
                Case ImageAlignToText.RightCenter : Return ContentAlignment.MiddleRight
                Case ImageAlignToText.RightBottom : Return ContentAlignment.BottomRight
                Case ImageAlignToText.TopLeft, ImageAlignToText.TopCenter, ImageAlignToText.TopRight : Return ContentAlignment.TopCenter
                Case ImageAlignToText.BottomLeft, ImageAlignToText.BottomCenter, ImageAlignToText.BottomRight : Return ContentAlignment.BottomCenter
                Case Else : Return ContentAlignment.MiddleLeft
            End Select
        End Function
        Friend Function SameValue(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing Then Return b Is Nothing
            If b Is Nothing Then Return False
            Return a.Equals(b)
        End Function
    End Module

    ''' <summary>A text editor: a TextBox whose EditValue follows its text; Properties carries read-only, length, password and mask.</summary>
    Public Class TextEdit
        Inherits TextBox
        Implements ISupportInitialize

        Private ReadOnly _props As RepositoryItem
        Private _editValue As Object
        Private _settingText As Integer
        Private _applying As Boolean
        Private _errorText As String = ""
        Private Shared _errors As ErrorProvider

        Public Sub New()
            _props = CreateRepositoryItem()
            _props.OwnerEdit = Me
            AddHandler _props.PropertiesChanged, Sub() ApplyProperties()
        End Sub

        Protected Overridable Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemTextEdit
        End Function

        ''' <summary>The settings of this editor.</summary>
        Public ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return CType(_props, RepositoryItemTextEdit)
            End Get
        End Property
        Friend ReadOnly Property PropertiesBase As RepositoryItem
            Get
                Return _props
            End Get
        End Property

        Friend Property EnterMoveNextControl As Boolean
        Public Property IsModified As Boolean
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' Stored only in this stub; no tooltip appears, while a DevExpress editor shows its
        ''' ToolTip text when the pointer rests on it.
        ''' </summary>
        Public Property ToolTip As String = ""
        Friend Property SuperTip As Object

        Public Overridable Property EditValue As Object
            Get
                Return _editValue
            End Get
            Set(value As Object)
                SetEditValueCore(value, True)
            End Set
        End Property

        ''' <summary>Stores the value, shows it as text and calls OnEditValueChanged.</summary>
        Friend Sub SetEditValueCore(ByVal value As Object, ByVal bUpdateText As Boolean)
            If SameValue(_editValue, value) Then
                If bUpdateText Then UpdateDisplayText()
                Exit Sub
            End If
            _editValue = value
            If bUpdateText Then UpdateDisplayText()
            OnEditValueChanged()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, and no EditValueChanged event is declared. A DevExpress
        ''' editor raises EditValueChanging and EditValueChanged when its value changes.
        ''' </summary>
        Protected Overridable Sub OnEditValueChanged()
        End Sub

        ''' <summary>The text shown for a value.</summary>
        Protected Overridable Function GetDisplayText(ByVal value As Object) As String
            Dim s As String
            If value Is Nothing OrElse IsDBNull(value) Then
                s = ""
            ElseIf Properties.Mask.UseMaskAsDisplayFormat AndAlso Properties.Mask.EditMask <> "" AndAlso TypeOf value Is IFormattable Then
                Try
                    s = CType(value, IFormattable).ToString(Properties.Mask.EditMask, Nothing)
                Catch
                    s = Convert.ToString(value)
                End Try
            Else
                s = _props.GetDisplayText(value)
            End If
            Return s
        End Function

        ''' <summary>The value that typed text stands for.</summary>
        Protected Overridable Function ParseEditText(ByVal sText As String) As Object
            If Properties.Mask.MaskType = Mask.MaskType.Numeric Then
                If sText.Trim() = "" Then Return Nothing
                Dim d As Decimal
                If Decimal.TryParse(sText, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, d) Then Return d
            End If
            Return sText
        End Function

        Friend Sub UpdateDisplayText()
            _settingText += 1
            Try
                MyBase.Text = GetDisplayText(_editValue)
            Finally
                _settingText -= 1
            End Try
        End Sub

        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            If _settingText = 0 Then
                IsModified = True
                SetEditValueCore(ParseEditText(MyBase.Text), False)
            End If
            MyBase.OnTextChanged(e)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If Not Properties.Mask.AllowsChar(e.KeyChar) Then e.Handled = True
            MyBase.OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If Not e.Handled AndAlso EnterMoveNextControl AndAlso e.KeyCode = Keys.Enter AndAlso Not Multiline Then
                e.Handled = True
                If Parent IsNot Nothing Then Parent.SelectNextControl(Me, Not e.Shift, True, True, True)
            End If
        End Sub

        Protected Overrides Sub OnReadOnlyChanged(e As EventArgs)
            If Not _applying Then _props.ReadOnly = MyBase.ReadOnly
            MyBase.OnReadOnlyChanged(e)
        End Sub

        ''' <summary>Puts Properties onto the TextBox.</summary>
        Protected Overridable Sub ApplyProperties()
            _applying = True
            Try
                Dim p = Properties
                If MyBase.ReadOnly <> p.ReadOnly Then MyBase.ReadOnly = p.ReadOnly
                If p.MaxLength > 0 Then MyBase.MaxLength = p.MaxLength
                If p.PasswordChar <> ChrW(0) Then MyBase.PasswordChar = p.PasswordChar
                If p.UseSystemPasswordChar Then MyBase.UseSystemPasswordChar = True
                If MyBase.CharacterCasing <> p.CharacterCasing Then MyBase.CharacterCasing = p.CharacterCasing
                p.Appearance.ApplyTo(Me)
                If p.Appearance.Options.UseTextOptions Then MyBase.TextAlign = p.Appearance.TextOptions.ToHorizontalAlignment()
                If p.BorderStyle = BorderStyles.NoBorder Then MyBase.BorderStyle = BorderStyle.None
            Finally
                _applying = False
            End Try
            UpdateDisplayText()
        End Sub

        ''' <summary>Makes the text read-only (as the text editor styles do) without making the editor read-only.</summary>
        Friend Sub SetTextReadOnly(ByVal bReadOnly As Boolean)
            Dim bWas = _applying
            _applying = True
            Try
                MyBase.ReadOnly = bReadOnly
            Finally
                _applying = bWas
            End Try
        End Sub

        Public Overridable Sub Reset()
            EditValue = Nothing
        End Sub

        ''' <summary>An error shown beside the editor (cleared with "").</summary>
        Public Property ErrorText As String
            Get
                Return _errorText
            End Get
            Set(value As String)
                _errorText = If(value, "")
                If _errors Is Nothing Then _errors = New ErrorProvider()
                _errors.SetError(Me, _errorText)
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _props.BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _props.EndUpdate()
        End Sub
    End Class

    ''' <summary>The buttons of a ButtonEdit. Mono does not paint controls inside a TextBox, so the strip stands
    ''' over the editor's right end as a sibling in the editor's parent (inside it only in table and flow layouts).</summary>
    Friend Class EditButtonStrip
        Inherits FlowLayoutPanel
        Public Sub New()
            AutoSize = False
            WrapContents = False
            Margin = New Padding(0)
            Padding = New Padding(0)
            FlowDirection = FlowDirection.LeftToRight
            TabStop = False
        End Sub
    End Class

    ''' <summary>A text editor with buttons at its right; a click calls OnEditorButtonClick.</summary>
    Public Class ButtonEdit
        Inherits TextEdit
        Private ReadOnly _buttonHost As New EditButtonStrip
        Private _buildingButtons As Boolean

        Public Sub New()
            MyBase.New()
            BuildButtons()
        End Sub

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemButtonEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return CType(PropertiesBase, RepositoryItemButtonEdit)
            End Get
        End Property

        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            If _buttonHost IsNot Nothing Then BuildButtons()
            If Properties.TextEditStyle <> TextEditStyles.Standard AndAlso Not Properties.ReadOnly Then
                SetTextReadOnly(True)
                If Not Properties.Appearance.Options.UseBackColor Then BackColor = SystemColors.Window
            End If
        End Sub

        Private Sub BuildButtons()
            If _buildingButtons Then Exit Sub
            _buildingButtons = True
            Try
                _buttonHost.SuspendLayout()
                For Each c As Control In _buttonHost.Controls.Cast(Of Control).ToList()
                    c.Dispose()
                Next
                _buttonHost.Controls.Clear()
                For Each eb In Properties.Buttons
                    If Not eb.Visible Then Continue For
                    Dim b As New Button With {.Text = eb.GlyphText(), .Image = eb.Image, .Enabled = eb.Enabled, .TabStop = False,
                                              .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0), .Padding = New Padding(0),
                                              .Width = If(eb.Width > 0, eb.Width, If(eb.Caption <> "", TextRenderer.MeasureText(eb.Caption, Font).Width + 8, 17)),
                                              .Height = ButtonHeight(), .Font = New Font(FontFamily.GenericSansSerif, 6.0!), .Tag = eb, .Cursor = Cursors.Default,
                                              .BackColor = SystemColors.Control}
                    b.FlatAppearance.BorderSize = 0
                    AddHandler b.Click, Sub(s, ev) PerformButtonClick(CType(CType(s, Button).Tag, EditorButton))
                    _buttonHost.Controls.Add(b)
                Next
                _buttonHost.ResumeLayout()
            Finally
                _buildingButtons = False
            End Try
            PlaceButtons()
        End Sub

        Private Function ButtonHeight() As Integer
            Return Math.Max(10, Height - If(BorderStyle = BorderStyle.None, 0, 4))
        End Function

        ''' <summary>Puts the strip over the right end of the editor.</summary>
        Private Sub PlaceButtons()
            If _buttonHost Is Nothing Then Exit Sub
            Dim iWidth = _buttonHost.Controls.Cast(Of Control).Sum(Function(c) c.Width)
            Dim iInset = If(BorderStyle = BorderStyle.None, 0, 2)
            For Each c As Control In _buttonHost.Controls
                c.Height = ButtonHeight()
            Next
            Dim host = _buttonHost.Parent
            If host Is Nothing Then Exit Sub
            If host Is Me Then
                _buttonHost.Bounds = New Rectangle(ClientSize.Width - iWidth, 0, iWidth, ClientSize.Height)
            Else
                _buttonHost.Bounds = New Rectangle(Right - iWidth - iInset, Top + iInset, iWidth, ButtonHeight())
                _buttonHost.Visible = Visible AndAlso iWidth > 0
                _buttonHost.Enabled = Enabled AndAlso Not Properties.ReadOnly
                _buttonHost.BringToFront()
            End If
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If _buttonHost Is Nothing Then Exit Sub
            If _buttonHost.Parent IsNot Nothing Then _buttonHost.Parent.Controls.Remove(_buttonHost)
            If Parent Is Nothing Then Exit Sub
            If TypeOf Parent Is TableLayoutPanel OrElse TypeOf Parent Is FlowLayoutPanel Then
                Controls.Add(_buttonHost)
            Else
                Parent.Controls.Add(_buttonHost)
            End If
            PlaceButtons()
        End Sub

        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            MyBase.OnLocationChanged(e)
            PlaceButtons()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            PlaceButtons()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            PlaceButtons()
        End Sub

        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)
            PlaceButtons()
        End Sub

        Protected Overrides Sub OnReadOnlyChanged(e As EventArgs)
            MyBase.OnReadOnlyChanged(e)
            PlaceButtons()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso _buttonHost IsNot Nothing Then
                If _buttonHost.Parent IsNot Nothing AndAlso _buttonHost.Parent IsNot Me Then _buttonHost.Parent.Controls.Remove(_buttonHost)
                _buttonHost.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>Does what a click on the button does.</summary>
        Public Sub PerformClick(ByVal btn As EditorButton)
            PerformButtonClick(btn)
        End Sub

        Friend Overridable Sub PerformButtonClick(ByVal btn As EditorButton)
            If btn Is Nothing OrElse Not Enabled Then Exit Sub
            OnEditorButtonClick(btn)
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, and no ButtonClick or ButtonPressed event is declared. A
        ''' DevExpress ButtonEdit raises ButtonClick for each click on one of its buttons.
        ''' </summary>
        Protected Overridable Sub OnEditorButtonClick(ByVal btn As EditorButton)
        End Sub
    End Class

    ''' <summary>An editor with a drop-down part shown under it.</summary>
    Public Class PopupBaseEdit
        Inherits ButtonEdit
        Private _dropDown As ToolStripDropDown
        Private _popupControl As Control

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemPopupBase
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemPopupBase
            Get
                Return CType(PropertiesBase, RepositoryItemPopupBase)
            End Get
        End Property

        Friend ReadOnly Property IsPopupOpen As Boolean
            Get
                Return _dropDown IsNot Nothing AndAlso _dropDown.Visible
            End Get
        End Property

        ''' <summary>The control shown in the drop-down (filled by each editor); Enter in it takes the choice, Escape drops it.</summary>
        Protected Overridable Function CreatePopupControl() As Control
            Return Nothing
        End Function

        ''' <summary>Takes the choice made in the drop-down.</summary>
        Protected Overridable Sub AcceptPopupValue(ByVal ctl As Control)
        End Sub

        ''' <summary>
        ''' Opens without raising any event in this stub. A DevExpress popup editor raises
        ''' QueryPopUp and Popup when it opens, and CloseUp and Closed when it closes.
        ''' </summary>
        Friend Overridable Sub ShowPopup()
            If Properties.ReadOnly OrElse Not Enabled OrElse IsPopupOpen Then Exit Sub
            _popupControl = CreatePopupControl()
            If _popupControl Is Nothing Then Exit Sub
            AddHandler _popupControl.KeyDown, Sub(s, e)
                                                  If e.KeyCode = Keys.Enter Then ClosePopup()
                                                  If e.KeyCode = Keys.Escape Then CancelPopup()
                                              End Sub
            _dropDown = New ToolStripDropDown With {.Padding = New Padding(0), .AutoClose = True}
            Dim host As New ToolStripControlHost(_popupControl) With {.Margin = New Padding(0), .Padding = New Padding(0), .AutoSize = False, .Size = _popupControl.Size}
            _dropDown.Items.Add(host)
            _dropDown.Show(Me, New Point(0, Height))
            _popupControl.Focus()
        End Sub

        ''' <summary>Closes the drop-down and takes its choice.</summary>
        Friend Overridable Sub ClosePopup()
            If Not IsPopupOpen Then Exit Sub
            AcceptPopupValue(_popupControl)
            _dropDown.Close()
            Focus()
        End Sub

        Friend Overridable Sub CancelPopup()
            If IsPopupOpen Then _dropDown.Close()
        End Sub

        Protected Overrides Sub OnEditorButtonClick(btn As EditorButton)
            If btn.Kind = ButtonPredefines.Combo OrElse btn.Kind = ButtonPredefines.DropDown OrElse btn.Kind = ButtonPredefines.Down OrElse btn.Index = 0 Then
                If IsPopupOpen Then CancelPopup() Else ShowPopup()
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.F4 OrElse (e.Alt AndAlso e.KeyCode = Keys.Down) Then
                ShowPopup() : e.Handled = True : Exit Sub
            End If
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If Properties.TextEditStyle = TextEditStyles.DisableTextEditor Then ShowPopup()
        End Sub
    End Class

    ''' <summary>A combo box: text with a drop-down list of Properties.Items.</summary>
    Public Class ComboBoxEdit
        Inherits PopupBaseEdit
        Private _selectedIndex As Integer = -1

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemComboBox
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return CType(PropertiesBase, RepositoryItemComboBox)
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                If value < -1 OrElse value >= Properties.Items.Count Then value = -1
                EditValue = If(value = -1, Nothing, Properties.Items(value))
            End Set
        End Property

        Public Property SelectedItem As Object
            Get
                Return If(_selectedIndex >= 0 AndAlso _selectedIndex < Properties.Items.Count, Properties.Items(_selectedIndex), Nothing)
            End Get
            Set(value As Object)
                EditValue = value
            End Set
        End Property

        Protected Overrides Sub OnEditValueChanged()
            _selectedIndex = FindIndex(EditValue)
            MyBase.OnEditValueChanged()
        End Sub

        Private Function FindIndex(ByVal value As Object) As Integer
            If value Is Nothing Then Return -1
            Dim items = Properties.Items
            For i = 0 To items.Count - 1
                If Object.Equals(items(i), value) Then Return i
            Next
            Dim s = Convert.ToString(value)
            For i = 0 To items.Count - 1
                If String.Equals(Convert.ToString(items(i)), s) Then Return i
            Next
            Return -1
        End Function

        Protected Overrides Function ParseEditText(sText As String) As Object
            Dim i = FindIndex(sText)
            If i >= 0 Then Return Properties.Items(i)
            Return sText
        End Function

        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            _selectedIndex = FindIndex(EditValue)
        End Sub

        Protected Overrides Function CreatePopupControl() As Control
            Dim lst As New ListBox With {.IntegralHeight = False, .BorderStyle = BorderStyle.None, .Font = Font}
            For Each o In Properties.Items
                lst.Items.Add(o)
            Next
            lst.Width = Math.Max(Width, 60)
            lst.Height = Math.Max(1, Math.Min(Properties.DropDownRows, Math.Max(1, lst.Items.Count))) * lst.ItemHeight + 4
            lst.SelectedIndex = _selectedIndex
            AddHandler lst.Click, Sub() ClosePopup()
            Return lst
        End Function

        Protected Overrides Sub AcceptPopupValue(ctl As Control)
            Dim lst = TryCast(ctl, ListBox)
            If lst IsNot Nothing AndAlso lst.SelectedIndex >= 0 Then SelectedIndex = lst.SelectedIndex
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If Not IsPopupOpen AndAlso Not Properties.ReadOnly AndAlso Properties.Items.Count > 0 AndAlso Not e.Alt Then
                If e.KeyCode = Keys.Down Then
                    SelectedIndex = Math.Min(Properties.Items.Count - 1, _selectedIndex + 1) : e.Handled = True : Exit Sub
                ElseIf e.KeyCode = Keys.Up Then
                    SelectedIndex = Math.Max(0, _selectedIndex - 1) : e.Handled = True : Exit Sub
                End If
            End If
            MyBase.OnKeyDown(e)
        End Sub
    End Class

    ''' <summary>A date editor: typed or picked from a calendar; EditValue is a Date or Nothing.</summary>
    Public Class DateEdit
        Inherits PopupBaseEdit

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemDateEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemDateEdit
            Get
                Return CType(PropertiesBase, RepositoryItemDateEdit)
            End Get
        End Property

        Public Property DateTime As DateTime
            Get
                If TypeOf EditValue Is DateTime Then Return CType(EditValue, DateTime)
                Return DateTime.MinValue
            End Get
            Set(value As DateTime)
                EditValue = value
            End Set
        End Property

        Public Property DateTimeOffset As DateTimeOffset
            Get
                Return New DateTimeOffset(DateTime)
            End Get
            Set(value As DateTimeOffset)
                EditValue = value.DateTime
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return MyBase.EditValue
            End Get
            Set(value As Object)
                If TypeOf value Is String Then
                    Dim d As DateTime
                    If DateTime.TryParse(CStr(value), d) Then value = d Else value = Nothing
                ElseIf IsDBNull(value) Then
                    value = Nothing
                End If
                MyBase.EditValue = value
            End Set
        End Property

        Protected Overrides Function GetDisplayText(value As Object) As String
            If TypeOf value Is DateTime Then
                Return CType(value, DateTime).ToString(Properties.FormatString())
            End If
            Return MyBase.GetDisplayText(value)
        End Function

        Protected Overrides Function ParseEditText(sText As String) As Object
            If sText.Trim() = "" Then Return Nothing
            Dim d As DateTime
            If DateTime.TryParseExact(sText, Properties.FormatString(), Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then Return d
            If DateTime.TryParse(sText, d) Then Return d
            Return EditValue
        End Function

        Protected Overrides Sub OnLeave(e As EventArgs)
            UpdateDisplayText()
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Function CreatePopupControl() As Control
            Dim cal As New MonthCalendar With {.MaxSelectionCount = 1}
            If TypeOf EditValue Is DateTime Then cal.SetDate(CType(EditValue, DateTime))
            AddHandler cal.DateSelected, Sub() ClosePopup()
            Return cal
        End Function

        Protected Overrides Sub AcceptPopupValue(ctl As Control)
            Dim cal = TryCast(ctl, MonthCalendar)
            If cal Is Nothing Then Exit Sub
            Dim t = If(TypeOf EditValue Is DateTime, CType(EditValue, DateTime).TimeOfDay, TimeSpan.Zero)
            EditValue = cal.SelectionStart.Date.Add(t)
        End Sub
    End Class

    Public Class BaseSpinEdit
        Inherits ButtonEdit
    End Class

    ''' <summary>A time editor: typed, or moved by its spin buttons (an hour before the colon, a minute after it).</summary>
    Public Class TimeEdit
        Inherits BaseSpinEdit

        Public Sub New()
            MyBase.New()
            Properties.Buttons.Clear()
            Properties.Buttons.Add(New EditorButton(ButtonPredefines.SpinUp))
            Properties.Buttons.Add(New EditorButton(ButtonPredefines.SpinDown))
            Properties.Buttons.DefaultsOnly = True
        End Sub

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemTimeEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemTimeEdit
            Get
                Return CType(PropertiesBase, RepositoryItemTimeEdit)
            End Get
        End Property

        Public Property Time As DateTime
            Get
                If TypeOf EditValue Is DateTime Then Return CType(EditValue, DateTime)
                If TypeOf EditValue Is TimeSpan Then Return DateTime.MinValue.Add(CType(EditValue, TimeSpan))
                Return DateTime.MinValue
            End Get
            Set(value As DateTime)
                EditValue = value
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return MyBase.EditValue
            End Get
            Set(value As Object)
                If TypeOf value Is String Then
                    Dim d As DateTime
                    If DateTime.TryParse(CStr(value), d) Then value = d Else value = Nothing
                ElseIf TypeOf value Is TimeSpan Then
                    value = DateTime.MinValue.Add(CType(value, TimeSpan))
                ElseIf IsDBNull(value) Then
                    value = Nothing
                End If
                MyBase.EditValue = value
            End Set
        End Property

        Protected Overrides Function GetDisplayText(value As Object) As String
            If TypeOf value Is DateTime Then Return CType(value, DateTime).ToString(Properties.FormatString())
            Return MyBase.GetDisplayText(value)
        End Function

        Protected Overrides Function ParseEditText(sText As String) As Object
            If sText.Trim() = "" Then Return Nothing
            Dim d As DateTime
            If DateTime.TryParseExact(sText, Properties.FormatString(), Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, d) Then Return d
            If DateTime.TryParse(sText, d) Then Return d
            Return EditValue
        End Function

        Protected Overrides Sub OnLeave(e As EventArgs)
            UpdateDisplayText()
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Sub OnEditorButtonClick(btn As EditorButton)
            If Properties.ReadOnly Then Exit Sub
            If Not {ButtonPredefines.SpinDown, ButtonPredefines.Down, ButtonPredefines.SpinUp, ButtonPredefines.Up}.Contains(btn.Kind) Then Exit Sub
            Dim iSign = If(btn.Kind = ButtonPredefines.SpinDown OrElse btn.Kind = ButtonPredefines.Down, -1, 1)
            Dim bHour = SelectionStart <= Math.Max(0, Text.IndexOf(":"c))
            Time = If(bHour, Time.AddHours(iSign), Time.AddMinutes(iSign))
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If (e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down) AndAlso Not Properties.ReadOnly Then
                OnEditorButtonClick(New EditorButton(If(e.KeyCode = Keys.Up, ButtonPredefines.SpinUp, ButtonPredefines.SpinDown)))
                e.Handled = True : Exit Sub
            End If
            MyBase.OnKeyDown(e)
        End Sub
    End Class

    ''' <summary>A drop-down list over a data source: EditValue is the ValueMember, the text is the DisplayMember.</summary>
    Public Class LookUpEditBase
        Inherits PopupBaseEdit

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemLookUpEdit
        End Function

        Friend ReadOnly Property LookUpProperties As RepositoryItemLookUpEditBase
            Get
                Return CType(PropertiesBase, RepositoryItemLookUpEditBase)
            End Get
        End Property

        Protected Overrides Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return LookUpProperties.NullText
            Dim i = LookUpProperties.GetDataSourceRowIndex(LookUpProperties.ValueMember, value)
            If i < 0 Then Return LookUpProperties.NullText
            Return Convert.ToString(LookUpProperties.GetDataSourceValue(LookUpProperties.DisplayMember, i))
        End Function

        Protected Overrides Function ParseEditText(sText As String) As Object
            Dim i = LookUpProperties.GetDataSourceRowIndex(LookUpProperties.DisplayMember, sText)
            If i < 0 Then Return If(sText = "", Nothing, EditValue)
            Return LookUpProperties.GetDataSourceValue(LookUpProperties.ValueMember, i)
        End Function

        Protected Overrides Sub OnLeave(e As EventArgs)
            UpdateDisplayText()
            MyBase.OnLeave(e)
        End Sub

        Friend Property ItemIndex As Integer
            Get
                Return LookUpProperties.GetDataSourceRowIndex(LookUpProperties.ValueMember, EditValue)
            End Get
            Set(value As Integer)
                EditValue = LookUpProperties.GetDataSourceValue(LookUpProperties.ValueMember, value)
            End Set
        End Property

        ''' <summary>
        ''' The list shows only the DisplayMember field of each row in this stub. A DevExpress
        ''' LookUpEdit shows the columns of Properties.Columns, or the fields of the data source, in
        ''' its drop-down.
        ''' </summary>
        Protected Overrides Function CreatePopupControl() As Control
            Dim lst As New ListBox With {.IntegralHeight = False, .BorderStyle = BorderStyle.None, .Font = Font}
            For Each r In LookUpProperties.GetRows()
                lst.Items.Add(Convert.ToString(RepositoryItemLookUpEditBase.GetField(r, LookUpProperties.DisplayMember)))
            Next
            lst.Width = Math.Max(Width, 60)
            lst.Height = Math.Max(1, Math.Min(LookUpProperties.DropDownRows, Math.Max(1, lst.Items.Count))) * lst.ItemHeight + 4
            lst.SelectedIndex = Math.Min(ItemIndex, lst.Items.Count - 1)
            AddHandler lst.Click, Sub() ClosePopup()
            Return lst
        End Function

        Protected Overrides Sub AcceptPopupValue(ctl As Control)
            Dim lst = TryCast(ctl, ListBox)
            If lst IsNot Nothing AndAlso lst.SelectedIndex >= 0 Then ItemIndex = lst.SelectedIndex
        End Sub
    End Class

    Public Class LookUpEdit
        Inherits LookUpEditBase
        Public Shadows ReadOnly Property Properties As RepositoryItemLookUpEdit
            Get
                Return CType(PropertiesBase, RepositoryItemLookUpEdit)
            End Get
        End Property
    End Class

    ''' <summary>A drop-down of check boxes: EditValue lists the checked values, separated by Properties.SeparatorChar.</summary>
    Public Class CheckedComboBoxEdit
        Inherits PopupBaseEdit

        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemCheckedComboBoxEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemCheckedComboBoxEdit
            Get
                Return CType(PropertiesBase, RepositoryItemCheckedComboBoxEdit)
            End Get
        End Property

        Private Function Sep() As String
            Return Properties.SeparatorChar & " "
        End Function

        ''' <summary>Checks the items whose values the text names and shows their descriptions.</summary>
        Friend Sub SetEditValue(ByVal value As Object)
            Properties.SyncItemsFromDataSource()
            Dim parts = If(value Is Nothing OrElse IsDBNull(value), New String() {}, Convert.ToString(value).Split(Properties.SeparatorChar).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray())
            For Each it In Properties.Items
                it.Checked = parts.Contains(Convert.ToString(it.Value))
            Next
            RefreshEditValue()
        End Sub

        Friend Sub RefreshEditValue()
            Dim sVal = String.Join(Sep(), Properties.Items.Where(Function(i) i.Checked).Select(Function(i) Convert.ToString(i.Value)))
            MyBase.EditValue = sVal
        End Sub

        Public Overrides Property EditValue As Object
            Get
                Return MyBase.EditValue
            End Get
            Set(value As Object)
                SetEditValue(value)
            End Set
        End Property

        Protected Overrides Function GetDisplayText(value As Object) As String
            Return String.Join(Sep(), Properties.Items.Where(Function(i) i.Checked).Select(Function(i) i.ToString()))
        End Function

        Protected Overrides Function ParseEditText(sText As String) As Object
            Return EditValue
        End Function

        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            If Not Properties.ReadOnly Then SetTextReadOnly(True)
        End Sub

        Protected Overrides Function CreatePopupControl() As Control
            If Properties.Items.Count = 0 Then Properties.SyncItemsFromDataSource()
            Dim lst As New CheckedListBox With {.IntegralHeight = False, .BorderStyle = BorderStyle.None, .CheckOnClick = True, .Font = Font}
            For Each it In Properties.Items
                lst.Items.Add(it, it.Checked)
            Next
            lst.Width = Math.Max(Width, 80)
            lst.Height = Math.Max(1, Math.Min(Properties.DropDownRows, Math.Max(1, lst.Items.Count))) * lst.ItemHeight + 6
            AddHandler lst.Leave, Sub() ClosePopup()
            Return lst
        End Function

        Protected Overrides Sub AcceptPopupValue(ctl As Control)
            Dim lst = TryCast(ctl, CheckedListBox)
            If lst Is Nothing Then Exit Sub
            For i = 0 To lst.Items.Count - 1
                CType(lst.Items(i), CheckedListBoxItem).Checked = lst.GetItemChecked(i)
            Next
            RefreshEditValue()
        End Sub
    End Class

    ''' <summary>A multi-line text editor.</summary>
    Public Class MemoEdit
        Inherits TextEdit
        Public Sub New()
            MyBase.New()
            Multiline = True
            AcceptsReturn = True
            ScrollBars = ScrollBars.Vertical
        End Sub
        Protected Overrides Function CreateRepositoryItem() As RepositoryItem
            Return New RepositoryItemMemoEdit
        End Function
        Public Shadows ReadOnly Property Properties As RepositoryItemMemoEdit
            Get
                Return CType(PropertiesBase, RepositoryItemMemoEdit)
            End Get
        End Property
        Protected Overrides Sub ApplyProperties()
            MyBase.ApplyProperties()
            ScrollBars = Properties.ScrollBars
            WordWrap = Properties.WordWrap
        End Sub
    End Class

    ''' <summary>A check box (or, with CheckBoxOptions.Style Radio, a radio button among the check edits of its parent).</summary>
    Public Class CheckEdit
        Inherits CheckBox
        Implements ISupportInitialize

        Private ReadOnly _props As RepositoryItemCheckEdit
        Private _applying As Boolean

        Public Sub New()
            _props = CreateRepositoryItem()
            _props.OwnerEdit = Me
            AddHandler _props.PropertiesChanged, Sub() ApplyProperties()
        End Sub

        Protected Overridable Function CreateRepositoryItem() As RepositoryItemCheckEdit
            Return New RepositoryItemCheckEdit
        End Function

        Public ReadOnly Property Properties As RepositoryItemCheckEdit
            Get
                Return _props
            End Get
        End Property

        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Friend Property EnterMoveNextControl As Boolean
        Public Property ToolTip As String = ""

        Public Property [ReadOnly] As Boolean
            Get
                Return _props.ReadOnly
            End Get
            Set(value As Boolean)
                _props.ReadOnly = value
            End Set
        End Property

        Public Property EditValue As Object
            Get
                Select Case CheckState
                    Case CheckState.Checked : Return _props.ValueChecked
                    Case CheckState.Unchecked : Return _props.ValueUnchecked
                    Case Else : Return _props.ValueGrayed
                End Select
            End Get
            Set(value As Object)
                If value Is Nothing OrElse IsDBNull(value) Then
                    CheckState = If(_props.AllowGrayed, CheckState.Indeterminate, CheckState.Unchecked)
                ElseIf Matches(value, _props.ValueChecked) Then
                    CheckState = CheckState.Checked
                ElseIf Matches(value, _props.ValueUnchecked) Then
                    CheckState = CheckState.Unchecked
                ElseIf TypeOf value Is Boolean OrElse TypeOf value Is String OrElse IsNumeric(value) Then
                    Dim b As Boolean
                    Try
                        b = CBool(value)
                    Catch
                        b = False
                    End Try
                    CheckState = If(b, CheckState.Checked, CheckState.Unchecked)
                Else
                    CheckState = CheckState.Indeterminate
                End If
            End Set
        End Property

        Private Shared Function Matches(ByVal a As Object, ByVal b As Object) As Boolean
            If b Is Nothing Then Return False
            If Object.Equals(a, b) Then Return True
            If IsNumeric(a) AndAlso IsNumeric(b) AndAlso Not TypeOf a Is Boolean AndAlso Not TypeOf b Is Boolean Then Return CDec(a) = CDec(b)
            Return False
        End Function

        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
                If Not _applying AndAlso _props IsNot Nothing Then
                    _applying = True
                    _props.Caption = value
                    _applying = False
                End If
            End Set
        End Property

        Private ReadOnly Property IsRadio As Boolean
            Get
                Return _props IsNot Nothing AndAlso _props.CheckBoxOptions.IsRadio
            End Get
        End Property

        Protected Overridable Sub ApplyProperties()
            If _applying Then Exit Sub
            _applying = True
            Try
                If _props.Caption <> "" AndAlso MyBase.Text <> _props.Caption Then MyBase.Text = _props.Caption
                _props.Appearance.ApplyTo(Me)
                Invalidate()
            Finally
                _applying = False
            End Try
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            If _props.ReadOnly Then Exit Sub
            If IsRadio AndAlso Checked Then
                RaiseClickOnly(e)
                Exit Sub
            End If
            MyBase.OnClick(e)
        End Sub

        Private Sub RaiseClickOnly(ByVal e As EventArgs)
            Dim bAuto = AutoCheck
            AutoCheck = False
            MyBase.OnClick(e)
            AutoCheck = bAuto
        End Sub

        Private _lastState As CheckState = CheckState.Unchecked

        Protected Overrides Sub OnCheckedChanged(e As EventArgs)
            MyBase.OnCheckedChanged(e)
            AfterStateChange()
        End Sub

        Protected Overrides Sub OnCheckStateChanged(e As EventArgs)
            MyBase.OnCheckStateChanged(e)
            AfterStateChange()
        End Sub

        ''' <summary>Unchecks the sibling radio edits, once per change of state
        ''' (Mono raises only CheckedChanged for some changes, Windows both).</summary>
        Private Sub AfterStateChange()
            If CheckState = _lastState Then Exit Sub
            _lastState = CheckState
            If IsRadio AndAlso Checked AndAlso Parent IsNot Nothing Then
                For Each c As Control In Parent.Controls
                    Dim ce = TryCast(c, CheckEdit)
                    If ce IsNot Nothing AndAlso ce IsNot Me AndAlso ce.IsRadio AndAlso ce.Properties.RadioGroupIndex = _props.RadioGroupIndex Then ce.Checked = False
                Next
            End If
            If IsRadio Then Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Not IsRadio Then
                MyBase.OnPaint(e)
                Exit Sub
            End If
            e.Graphics.Clear(If(BackColor.A = 255, BackColor, If(Parent IsNot Nothing, Parent.BackColor, SystemColors.Control)))
            Dim iGlyph = 13
            Dim bRight = CheckAlign = ContentAlignment.MiddleRight OrElse CheckAlign = ContentAlignment.TopRight OrElse CheckAlign = ContentAlignment.BottomRight
            Dim x = If(bRight, Width - iGlyph - 1, 1)
            Dim y = (Height - iGlyph) \ 2
            ControlPaint.DrawRadioButton(e.Graphics, x, y, iGlyph, iGlyph, If(Checked, ButtonState.Checked, ButtonState.Normal) Or If(Enabled, ButtonState.Normal, ButtonState.Inactive))
            Dim rText = If(bRight, New Rectangle(0, 0, Width - iGlyph - 4, Height), New Rectangle(iGlyph + 4, 0, Width - iGlyph - 4, Height))
            TextRenderer.DrawText(e.Graphics, Text, Font, rText, If(Enabled, ForeColor, SystemColors.GrayText), TextFormatFlags.VerticalCenter Or If(bRight, TextFormatFlags.Right, TextFormatFlags.Left) Or TextFormatFlags.EndEllipsis)
            If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(e.Graphics, rText)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _props.BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _props.EndUpdate()
        End Sub
    End Class

    ''' <summary>A checked list of CheckedListBoxItem (value, description, check state).</summary>
    Public Class BaseCheckedListBoxControl
        Inherits CheckedListBox
        Implements ISupportInitialize
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>A list of checked items (the type the project's functions take).</summary>
        Public Shadows Class CheckedItemCollection
            Inherits List(Of Object)
        End Class

        Private ReadOnly _items As New CheckedListBoxItemCollection
        Private _syncing As Boolean
        Public Sub New()
            CheckOnClick = True
            AddHandler _items.CollectionChanged, Sub() SyncList()
        End Sub

        Public Shadows ReadOnly Property Items As CheckedListBoxItemCollection
            Get
                Return _items
            End Get
        End Property

        Public Shadows Property ValueMember As String = ""

        Private Sub SyncList()
            _syncing = True
            MyBase.BeginUpdate()
            MyBase.Items.Clear()
            For Each it In _items
                MyBase.Items.Add(it, it.CheckState)
            Next
            MyBase.EndUpdate()
            _syncing = False
        End Sub

        Protected Overrides Sub OnItemCheck(ice As ItemCheckEventArgs)
            MyBase.OnItemCheck(ice)
            If Not _syncing AndAlso ice.Index >= 0 AndAlso ice.Index < _items.Count Then _items(ice.Index).CheckState = ice.NewValue
        End Sub

        Public Shadows Sub SetItemChecked(ByVal iIndex As Integer, ByVal bChecked As Boolean, ByVal bDummy As Boolean)
            SetItemChecked(iIndex, bChecked)
        End Sub
        Public Shadows Sub SetItemChecked(ByVal iIndex As Integer, ByVal bChecked As Boolean)
            _items(iIndex).Checked = bChecked
            MyBase.SetItemChecked(iIndex, bChecked)
        End Sub
        Friend Shadows Function GetItemChecked(ByVal iIndex As Integer) As Boolean
            Return _items(iIndex).Checked
        End Function
    End Class

    Public Class CheckedListBoxControl
        Inherits BaseCheckedListBoxControl
    End Class

    ''' <summary>A label; Appearance and AutoSizeMode are put onto the Label.</summary>
    Public Class LabelControl
        Inherits Label
        Private ReadOnly _appearance As New AppearanceObject
        Private ReadOnly _imageOptions As New ImageOptions
        Private _autoSizeMode As LabelAutoSizeMode = LabelAutoSizeMode.Default
        Private _border As BorderStyles = BorderStyles.Default

        Public Sub New()
            AddHandler _appearance.Changed, Sub() ApplyAppearance()
            AddHandler _imageOptions.Changed, Sub() MyBase.Image = _imageOptions.Image
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property
        Public ReadOnly Property ImageOptions As ImageOptions
            Get
                Return _imageOptions
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property ToolTip As String = ""

        Public Property ImageAlignToText As ImageAlignToText
            Get
                Return _imageAlignToText
            End Get
            Set(value As ImageAlignToText)
                _imageAlignToText = value
                If value <> ImageAlignToText.None Then MyBase.ImageAlign = ImageAlignFromText(value)
            End Set
        End Property
        Private _imageAlignToText As ImageAlignToText

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return _border
            End Get
            Set(value As BorderStyles)
                _border = value
                MyBase.BorderStyle = ToFormsBorder(value)
            End Set
        End Property

        Public Shadows Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return _autoSizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                _autoSizeMode = value
                MyBase.AutoSize = (value = LabelAutoSizeMode.Horizontal)
                If value = LabelAutoSizeMode.Vertical Then FitHeight()
            End Set
        End Property

        Private Sub FitHeight()
            If _autoSizeMode <> LabelAutoSizeMode.Vertical OrElse Width <= 0 Then Exit Sub
            Dim sz = TextRenderer.MeasureText(Text, Font, New Size(Width, Integer.MaxValue), TextFormatFlags.WordBreak)
            Height = sz.Height + Padding.Vertical
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitHeight()
        End Sub

        Private Sub ApplyAppearance()
            _appearance.ApplyTo(Me)
            If _appearance.Options.UseTextOptions Then MyBase.TextAlign = _appearance.TextOptions.ToContentAlignment(MyBase.TextAlign)
        End Sub
    End Class

    ''' <summary>A push button; Appearance and ImageOptions are put onto the Button.</summary>
    Public Class SimpleButton
        Inherits Button
        Private ReadOnly _appearance As New AppearanceObject
        Private ReadOnly _imageOptions As New ImageOptions

        Public Sub New()
            AddHandler _appearance.Changed, Sub() _appearance.ApplyTo(Me)
            AddHandler _imageOptions.Changed, Sub()
                                                  MyBase.Image = _imageOptions.Image
                                                  If _imageOptions.Location <> ImageLocation.Default Then ApplyImageLocation(Me, _imageOptions.Location)
                                              End Sub
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property
        Public ReadOnly Property ImageOptions As ImageOptions
            Get
                Return _imageOptions
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' Stored only in this stub, so the button still takes focus. A DevExpress SimpleButton
        ''' whose AllowFocus is False does not take focus.
        ''' </summary>
        Friend Property AllowFocus As Boolean = True
        Public Property ToolTip As String = ""
        Public Property ImageLocation As ImageLocation
            Get
                Return _imageOptions.Location
            End Get
            Set(value As ImageLocation)
                _imageOptions.Location = value
                ApplyImageLocation(Me, value)
            End Set
        End Property
    End Class

    ''' <summary>A panel; BorderStyle takes the DevExpress border kinds.</summary>
    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize
        Private ReadOnly _appearance As New AppearanceObject
        Private _border As BorderStyles = BorderStyles.Default

        Public Sub New()
            AddHandler _appearance.Changed, Sub() _appearance.ApplyTo(Me)
        End Sub
        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return _border
            End Get
            Set(value As BorderStyles)
                _border = value
                MyBase.BorderStyle = If(value = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
            End Set
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A panel with a caption (a GroupBox).</summary>
    Public Class GroupControl
        Inherits GroupBox
        Implements ISupportInitialize
        Private ReadOnly _appearance As New AppearanceObject
        Private ReadOnly _appearanceCaption As New AppearanceObject
        Private _showCaption As Boolean = True
        Private _caption As String = ""

        Public Sub New()
            AddHandler _appearance.Changed, Sub() _appearance.ApplyTo(Me)
            AddHandler _appearanceCaption.Changed, Sub()
                                                       If _appearanceCaption.Options.UseFont Then Font = _appearanceCaption.Font
                                                       If _appearanceCaption.Options.UseForeColor Then ForeColor = _appearanceCaption.ForeColor
                                                   End Sub
        End Sub
        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property GroupStyle As GroupStyle
        ''' <summary>
        ''' Stored only in this stub; the GroupBox draws its frame whatever the value. A DevExpress
        ''' GroupControl draws its border from this setting, and NoBorder hides it.
        ''' </summary>
        Public Property BorderStyle As BorderStyles
        Public Property ShowCaption As Boolean
            Get
                Return _showCaption
            End Get
            Set(value As Boolean)
                _showCaption = value
                MyBase.Text = If(value, _caption, "")
            End Set
        End Property
        Public Overrides Property Text As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "")
                MyBase.Text = If(_showCaption, _caption, "")
            End Set
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A form (the DevExpress skinned form on a plain Form).</summary>
    Public Class XtraForm
        Inherits Form
        Private ReadOnly _appearance As New AppearanceObject
        Public Sub New()
            AddHandler _appearance.Changed, Sub() _appearance.ApplyTo(Me)
        End Sub
        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
    End Class

    ''' <summary>A progress bar; Position is its value, Properties its range and step.</summary>
    Public Class ProgressBarControl
        Inherits ProgressBar
        Implements ISupportInitialize
        Private ReadOnly _props As New RepositoryItemProgressBar

        Public Sub New()
            _props.OwnerEdit = Me
            AddHandler _props.PropertiesChanged, Sub()
                                                     Minimum = _props.Minimum
                                                     Maximum = Math.Max(_props.Minimum, _props.Maximum)
                                                     [Step] = _props.Step
                                                 End Sub
        End Sub
        Public ReadOnly Property Properties As RepositoryItemProgressBar
            Get
                Return _props
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property Position As Integer
            Get
                Return Value
            End Get
            Set(value As Integer)
                Me.Value = Math.Max(Minimum, Math.Min(Maximum, value))
            End Set
        End Property
        Public Property EditValue As Object
            Get
                Return Position
            End Get
            Set(value As Object)
                Position = If(IsNumeric(value), CInt(value), 0)
            End Set
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _props.BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _props.EndUpdate()
        End Sub
    End Class

    ''' <summary>A picture; EditValue takes an Image or the bytes of one.</summary>
    Public Class PictureEdit
        Inherits PictureBox
        Implements ISupportInitialize
        Private ReadOnly _props As New RepositoryItemPictureEdit

        Public Sub New()
            _props.OwnerEdit = Me
            AddHandler _props.PropertiesChanged, Sub()
                                                     Select Case _props.SizeMode
                                                         Case PictureSizeMode.Stretch, PictureSizeMode.StretchHorizontal, PictureSizeMode.StretchVertical : SizeMode = PictureBoxSizeMode.StretchImage
                                                         ' Squeeze maps to Zoom in this stub, so a small
                                                         ' image is enlarged to fill the box. In DevExpress,
                                                         ' Squeeze shows an image that fits at its own size
                                                         ' and shrinks only a larger one.
                                                         Case PictureSizeMode.Zoom, PictureSizeMode.Squeeze : SizeMode = PictureBoxSizeMode.Zoom
                                                         Case Else : SizeMode = PictureBoxSizeMode.Normal
                                                     End Select
                                                 End Sub
        End Sub
        Public ReadOnly Property Properties As RepositoryItemPictureEdit
            Get
                Return _props
            End Get
        End Property
        Public Shadows Sub BeginInit() Implements ISupportInitialize.BeginInit
            _props.BeginUpdate()
        End Sub
        Public Shadows Sub EndInit() Implements ISupportInitialize.EndInit
            _props.EndUpdate()
        End Sub
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property EditValue As Object
            Get
                ' In this stub the getter always returns the Image, even when a byte array was
                ' assigned. A DevExpress PictureEdit keeps the assigned byte array as its
                ' EditValue.
                Return Image
            End Get
            Set(value As Object)
                If TypeOf value Is Byte() Then
                    Using ms As New IO.MemoryStream(CType(value, Byte()))
                        Image = New Bitmap(System.Drawing.Image.FromStream(ms))
                    End Using
                ElseIf TypeOf value Is Image Then
                    Image = CType(value, Image)
                Else
                    Image = Nothing
                End If
            End Set
        End Property
    End Class

    ''' <summary>Two panels with a splitter; Horizontal True puts them side by side.</summary>
    Public Class SplitContainerControl
        Inherits SplitContainer
        Implements ISupportInitialize
        Private _position As Integer = -1
        Private _collapsePanel As SplitCollapsePanel = SplitCollapsePanel.None
        Private _collapsed As Boolean
        Private _border As BorderStyles
        Private _fixed As SplitFixedPanel = SplitFixedPanel.Panel1

        Public Sub New()
            Orientation = Orientation.Vertical
            MyBase.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property ShowCaption As Boolean

        Public Property Horizontal As Boolean
            Get
                Return Orientation = Orientation.Vertical
            End Get
            Set(value As Boolean)
                Orientation = If(value, Orientation.Vertical, Orientation.Horizontal)
                ApplyPosition()
            End Set
        End Property

        Public Property SplitterPosition As Integer
            Get
                Return SplitterDistance
            End Get
            Set(value As Integer)
                _position = value
                ApplyPosition()
            End Set
        End Property

        Private Sub ApplyPosition()
            If _position < 0 Then Exit Sub
            Dim iSpace = If(Orientation = Orientation.Vertical, Width, Height) - SplitterWidth
            Dim iPos = If(_fixed = SplitFixedPanel.Panel2, iSpace - _position, _position)
            If iPos >= Panel1MinSize AndAlso iPos <= iSpace - Panel2MinSize Then
                Try
                    SplitterDistance = iPos
                Catch
                End Try
            End If
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            ApplyPosition()
        End Sub

        Friend Shadows Property FixedPanel As SplitFixedPanel
            Get
                Return _fixed
            End Get
            Set(value As SplitFixedPanel)
                _fixed = value
                MyBase.FixedPanel = CType(CInt(value), System.Windows.Forms.FixedPanel)
            End Set
        End Property

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return _border
            End Get
            Set(value As BorderStyles)
                _border = value
                MyBase.BorderStyle = ToFormsBorder(value)
            End Set
        End Property

        Public Property CollapsePanel As SplitCollapsePanel
            Get
                Return _collapsePanel
            End Get
            Set(value As SplitCollapsePanel)
                _collapsePanel = value
                ApplyCollapse()
            End Set
        End Property

        Public Property Collapsed As Boolean
            Get
                Return _collapsed
            End Get
            Set(value As Boolean)
                _collapsed = value
                ApplyCollapse()
            End Set
        End Property

        Public Sub SetPanelCollapsed(ByVal bCollapsed As Boolean)
            Collapsed = bCollapsed
        End Sub

        Private Sub ApplyCollapse()
            Panel1Collapsed = _collapsed AndAlso _collapsePanel = SplitCollapsePanel.Panel1
            Panel2Collapsed = _collapsed AndAlso _collapsePanel = SplitCollapsePanel.Panel2
        End Sub

        Public Shadows Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Shadows Sub EndInit() Implements ISupportInitialize.EndInit
            ApplyPosition()
        End Sub
    End Class

    ''' <summary>A splitter between docked controls.</summary>
    Public Class SplitterControl
        Inherits Splitter
        Private _border As BorderStyles
        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return _border
            End Get
            Set(value As BorderStyles)
                _border = value
                MyBase.BorderStyle = ToFormsBorder(value)
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraEditors.DXErrorProvider
    Public Enum ErrorType
        None = 0
        [Default] = 1
        Information = 2
        Warning = 3
        Critical = 4
    End Enum

    Public Class DXErrorProvider
        Inherits ErrorProvider
        Friend Overloads Sub SetError(ByVal ctl As Control, ByVal sText As String, ByVal eType As ErrorType)
            ' The error type is ignored in this stub, so every type shows the same ErrorProvider
            ' icon. DevExpress DXErrorProvider shows a different icon for Critical, Warning and
            ' Information.
            MyBase.SetError(ctl, sText)
        End Sub
    End Class
End Namespace
