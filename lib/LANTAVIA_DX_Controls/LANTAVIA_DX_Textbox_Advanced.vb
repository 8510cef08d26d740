''' <summary>
''' A text box that holds a record. The typed text is looked up through the DetailsObject (an
''' iGetDetails business class) or the parameter rows of ParamName when the box is left; with no
''' single match, or on the browse button, the listing form named by MenuName opens for the user
''' to pick one. The box keeps the record's ID, Code and Description and raises ID_Changed
''' whenever the ID changes.
''' </summary>
Public Class LANTAVIA_DX_Textbox_Advanced
    Inherits LANTAVIA_DX_Textbox

    Public Event ID_Changed(ByVal sender As Object, ByVal e As EventArgs)

    Private ReadOnly _typLookup As New AdvancedTextBox.clsAdvancedTextBox
    Private _eMode As DisplayMode = DisplayMode.Code
    Private _sLookedUpText As String = ""
    Private WithEvents _btnBrowse As LANTAVIA_DX_Button
    Private _imgBrowseButton As Image
    Private _ttpTips As ToolTip

    Public Property AlwaysExactMatch As Boolean
    Public Property BrowseButtonExist As Boolean = True
    Public Property DoNotBrowseEmpty As Boolean
    Public Property SuppressLookup As Boolean
    Public Property ShowButtonTooltip As Boolean
    Public Property ShowTextBoxTooltip As Boolean

    ''' <summary>True when the text shown is the record last found (it was not typed over since).</summary>
    Public ReadOnly Property IsExactMatch As Boolean
        Get
            Return Me.Text = "" OrElse (_typLookup.ID <> 0 AndAlso Me.Text = _sLookedUpText)
        End Get
    End Property

    Public Property CentralHandler As CentralHandlerLibrary.IHandler
        Get
            Return _typLookup.CentralHandler
        End Get
        Set(ByVal Value As CentralHandlerLibrary.IHandler)
            _typLookup.CentralHandler = Value
        End Set
    End Property

    Public Property DetailsObject As AdvancedTextBox.iGetDetails
        Get
            Return _typLookup.DetailsObject
        End Get
        Set(ByVal Value As AdvancedTextBox.iGetDetails)
            _typLookup.DetailsObject = Value
        End Set
    End Property

    Public Property MenuName As String
        Get
            Return _typLookup.MenuName
        End Get
        Set(ByVal Value As String)
            _typLookup.MenuName = If(Value, "")
        End Set
    End Property

    Public Property ParamName As String
        Get
            Return _typLookup.ParamName
        End Get
        Set(ByVal Value As String)
            _typLookup.ParamName = If(Value, "")
        End Set
    End Property

    Public Property SearchField1Value As String
        Get
            Return _typLookup.SearchField1Value
        End Get
        Set(ByVal Value As String)
            _typLookup.SearchField1Value = If(Value, "")
        End Set
    End Property

    Public Property SearchField2Value As String
        Get
            Return _typLookup.SearchField2Value
        End Get
        Set(ByVal Value As String)
            _typLookup.SearchField2Value = If(Value, "")
        End Set
    End Property

    ''' <summary>Values for the %NAME% markers of the lookup; Nothing when the marker has none.</summary>
    Public Property SearchCondition(ByVal sMarker As String) As Object
        Get
            Dim oValue As Object = Nothing
            _typLookup.SearchConditions.TryGetValue(sMarker, oValue)
            Return oValue
        End Get
        Set(ByVal Value As Object)
            _typLookup.SearchConditions(sMarker) = Value
        End Set
    End Property

    Public Property NumericValue As Double
        Get
            Return _typLookup.NumericValue
        End Get
        Set(ByVal Value As Double)
            _typLookup.NumericValue = Value
        End Set
    End Property

    ''' <summary>Code or Description: which the box shows and searches on; the other modes say how it may be edited.</summary>
    Public Property Mode As DisplayMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As DisplayMode)
            _eMode = Value
            Me.Properties.ReadOnly = IsSelectOnly()
        End Set
    End Property

    Public Property Code As String
        Get
            Return _typLookup.Code
        End Get
        Set(ByVal Value As String)
            _typLookup.Code = If(Value, "")
            ShowRecord()
        End Set
    End Property

    Public Property Description As String
        Get
            Return _typLookup.Description
        End Get
        Set(ByVal Value As String)
            _typLookup.Description = If(Value, "")
            ShowRecord()
        End Set
    End Property

    Public Property ID As Long
        Get
            Return _typLookup.ID
        End Get
        Set(ByVal Value As Long)
            If Value = _typLookup.ID Then Exit Property
            _typLookup.ID = Value
            RaiseEvent ID_Changed(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>The button that browses for this box; its clicks open the listing.</summary>
    Public Property BrowseButton As LANTAVIA_DX_Button
        Get
            Return _btnBrowse
        End Get
        Set(ByVal Value As LANTAVIA_DX_Button)
            _btnBrowse = Value
            If _btnBrowse IsNot Nothing AndAlso _imgBrowseButton IsNot Nothing Then _btnBrowse.ImageOptions.Image = _imgBrowseButton
        End Set
    End Property

    Public Property ImageBrowseButton As Image
        Get
            Return _imgBrowseButton
        End Get
        Set(ByVal Value As Image)
            _imgBrowseButton = Value
            If _btnBrowse IsNot Nothing AndAlso Value IsNot Nothing Then _btnBrowse.ImageOptions.Image = Value
        End Set
    End Property

    ''' <summary>
    ''' Looks the typed text up. With no single match (or bAlwaysBrowse) the user browses, unless
    ''' the box takes typed entries only; a failed lookup clears the record.
    ''' </summary>
    Public Sub LookupCode(ByVal bAlwaysBrowse As Boolean)
        Dim lOldID As Long = _typLookup.ID
        Dim bFound As Boolean = False
        Dim sText As String = If(Me.Text, "")

        If sText = "" AndAlso Not bAlwaysBrowse Then
            _typLookup.Clear()
        Else
            If Not bAlwaysBrowse Then
                bFound = _typLookup.Find(0, sText, sText, If(_eMode = DisplayMode.Description, AdvancedTextBox.eSearchField.Description, AdvancedTextBox.eSearchField.Code))
            End If
            If Not bFound AndAlso CanBrowse(sText, bAlwaysBrowse) Then
                bFound = _typLookup.Browse(Me, sText)
                ' A cancelled browse keeps what the box held
                If Not bFound AndAlso bAlwaysBrowse Then
                    Me.Text = _sLookedUpText
                    Exit Sub
                End If
            End If
            If Not bFound Then _typLookup.Clear()
        End If

        If bFound OrElse AlwaysExactMatch OrElse sText = "" Then
            ShowRecord()
        Else
            ' Keep what was typed so the user can correct it
            _sLookedUpText = Nothing
        End If
        UpdateTooltips()
        If _typLookup.ID <> lOldID Then RaiseEvent ID_Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Loads and shows the record of lID (0: of the ID the box holds).</summary>
    Public Sub PopulateDetails(ByVal lID As Long)
        Dim lOldID As Long = _typLookup.ID
        If lID = 0 Then lID = _typLookup.ID
        If lID = 0 OrElse Not _typLookup.Find(lID, "", "", AdvancedTextBox.eSearchField.ID) Then _typLookup.Clear()
        ShowRecord()
        UpdateTooltips()
        If _typLookup.ID <> lOldID Then RaiseEvent ID_Changed(Me, EventArgs.Empty)
    End Sub

    Private Function IsSelectOnly() As Boolean
        Select Case _eMode
            Case DisplayMode.ReadOnly, DisplayMode.Browse, DisplayMode.ListBoxSelectionOnly, DisplayMode.SelectMode, DisplayMode.RESTRICTSELECT
                Return True
        End Select
        Return False
    End Function

    Private Function CanBrowse(ByVal sText As String, ByVal bAlwaysBrowse As Boolean) As Boolean
        If Not BrowseButtonExist Then Return False
        If _eMode = DisplayMode.TextEntryOnly AndAlso Not bAlwaysBrowse Then Return False
        If sText = "" AndAlso DoNotBrowseEmpty Then Return False
        If AlwaysExactMatch AndAlso Not bAlwaysBrowse Then Return False
        Return True
    End Function

    Private Sub ShowRecord()
        ' In Description mode a record known only by its code shows the code.
        Me.Text = If(_eMode = DisplayMode.Description AndAlso _typLookup.Description <> "", _typLookup.Description, _typLookup.Code)
        _sLookedUpText = Me.Text
    End Sub

    Private Sub UpdateTooltips()
        If Not (ShowButtonTooltip OrElse ShowTextBoxTooltip) Then Exit Sub
        If _ttpTips Is Nothing Then _ttpTips = New ToolTip
        Dim sTip As String = If(_eMode = DisplayMode.Description, _typLookup.Code, _typLookup.Description)
        If ShowTextBoxTooltip Then _ttpTips.SetToolTip(Me, sTip)
        If ShowButtonTooltip AndAlso _btnBrowse IsNot Nothing Then _ttpTips.SetToolTip(_btnBrowse, sTip)
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _btnBrowse.Click
        LookupCode(True)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        ' A box whose text is cleared (by the user or by its screen) holds no record any more.
        If If(Me.Text, "") = "" AndAlso _typLookup.ID <> 0 AndAlso _typLookup.Code <> "" Then
            _typLookup.Clear()
            _sLookedUpText = ""
            UpdateTooltips()
            RaiseEvent ID_Changed(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        MyBase.OnValidated(e)
        ' A select-only box that a screen has opened for typing (its Properties.ReadOnly cleared) looks its text up too.
        If Not SuppressLookup AndAlso Not Me.Properties.ReadOnly AndAlso If(Me.Text, "") <> _sLookedUpText Then LookupCode(False)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _ttpTips IsNot Nothing Then _ttpTips.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
