''' <summary>
''' A text box that holds a record: the user types a code (or picks one by browsing) and the box
''' looks it up through its DetailsObject or the parameter rows of ParamName, keeping the ID, code
''' and description.
''' </summary>
Public Class AdvancedTextBox
    Inherits BaseTextBox

    Private ReadOnly _typLookup As New clsAdvancedTextBox
    Private _sLookedUpText As String = ""
    Private WithEvents _btnBrowse As Button

    Public Property CentralHandler As CentralHandlerLibrary.IHandler
        Get
            Return _typLookup.CentralHandler
        End Get
        Set(ByVal Value As CentralHandlerLibrary.IHandler)
            _typLookup.CentralHandler = Value
        End Set
    End Property

    Public Property DetailsObject As iGetDetails
        Get
            Return _typLookup.DetailsObject
        End Get
        Set(ByVal Value As iGetDetails)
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

    ''' <summary>When True a typed code that matches no record is not browsed for.</summary>
    Public Property AlwaysExactMatch As Boolean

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

    ''' <summary>True when the text shown is the record last found (it was not typed over since).</summary>
    Public ReadOnly Property IsExactMatch As Boolean
        Get
            Return Me.Text = "" OrElse (_typLookup.ID <> 0 AndAlso Me.Text = _sLookedUpText)
        End Get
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
            _typLookup.ID = Value
        End Set
    End Property

    ''' <summary>The button that browses for this box (Nothing when it has none); its clicks open the listing.</summary>
    Public Property BrowseButton As Button
        Get
            Return _btnBrowse
        End Get
        Set(ByVal Value As Button)
            _btnBrowse = Value
        End Set
    End Property

    ''' <summary>Looks the typed text up; when it matches no single record (or bAlwaysBrowse) the user browses.</summary>
    Public Sub LookupCode(ByVal bAlwaysBrowse As Boolean)
        Dim bFound As Boolean = False
        If Not bAlwaysBrowse AndAlso Me.Text = "" Then
            _typLookup.Clear()
        Else
            If Not bAlwaysBrowse Then bFound = _typLookup.Find(0, Me.Text, Me.Text, eSearchField.Code)
            If Not bFound AndAlso (bAlwaysBrowse OrElse Not AlwaysExactMatch) Then
                bFound = _typLookup.Browse(Me, Me.Text)
                If Not bFound AndAlso Not bAlwaysBrowse Then _typLookup.Clear()
            End If
        End If
        ShowRecord()
    End Sub

    ''' <summary>Loads the record of lID (0: of the ID the box holds) and shows it.</summary>
    Public Sub PopulateDetails(Optional ByVal lID As Long = 0)
        If lID = 0 Then lID = _typLookup.ID
        If lID = 0 OrElse Not _typLookup.Find(lID, "", "", eSearchField.ID) Then _typLookup.Clear()
        ShowRecord()
    End Sub

    ''' <summary>Shows the code of the record held.</summary>
    Private Sub ShowRecord()
        Me.Text = _typLookup.Code
        _sLookedUpText = Me.Text
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _btnBrowse.Click
        LookupCode(True)
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        MyBase.OnValidated(e)
        If Me.Text <> _sLookedUpText Then LookupCode(False)
    End Sub

End Class
