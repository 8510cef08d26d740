' Number-entry dialog: the caller sets the captions, the size, a default value and the rules
' (optional minimum and maximum, whether zero and negatives are accepted), shows the form, and
' afterwards reads Successful and EnteredNumber. The select button runs ValidateNumber and closes
' the form only when every rule passes, so a closed form with Successful still False means the
' user left through the exit button. All rule failures show the same "stdNumberInvalid" message
' through the connection's handler, and exceptions go to its error handler.
Imports LANTAVIA.Interfaces

Public Class frmNumberSelection

#Region "Constructor"

    Public Sub New(ByVal typConnection As IConnectionVars)
        ' Dieser Aufruf ist für den Designer erforderlich.
        _typConnection = typConnection
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

#End Region

#Region "Members"

    ''' <summary>
    ''' Supplies the message and error handlers used by every event and by validation.
    ''' </summary>
    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Bounds are only checked once their flags below are set, so an untouched 0 is never treated
    ''' as a limit.
    ''' </summary>
    Private _dMinimum As Double
    Private _dMaximum As Double
    Private _dEntered As Double

    Private _bMinimumSet As Boolean = False
    Private _bMaximumSet As Boolean = False
    ''' <summary>
    ''' Both False by default, so unless the caller opts in, 0 and any negative value are rejected.
    ''' </summary>
    Private _bZeroAllowed As Boolean = False
    Private _bNegativeAllowed As Boolean = False
    ''' <summary>
    ''' Set only on successful validation; the exit button leaves it False.
    ''' </summary>
    Private _bSuccessful As Boolean = False

#End Region

#Region "Properties"

    Public Property HeaderText() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal sText As String)
            Me.Text = sText
        End Set
    End Property

    Public Property SelectionText() As String
        Get
            Return Me.lblNumber.Text
        End Get
        Set(ByVal sText As String)
            Me.lblNumber.Text = sText
        End Set
    End Property

    Public WriteOnly Property FormWidth() As Integer
        Set(ByVal iWidth As Integer)
            ' Floor of 250, e.g. a request of 200 gives a width of 250.
            If iWidth < 250 Then iWidth = 250
            Me.Width = iWidth
        End Set
    End Property

    Public WriteOnly Property FormHeight() As Integer
        Set(ByVal iHeight As Integer)
            ' Floor of 180, e.g. a request of 100 gives a height of 180.
            If iHeight < 180 Then iHeight = 180
            Me.Height = iHeight
        End Set
    End Property

    Public WriteOnly Property DefaultNumber() As Double
        Set(ByVal dDefault As Double)
            ' CStr formats with the current culture, which matches the culture ValidateNumber
            ' parses with.
            Me.txtNumber.Text = CStr(dDefault)
        End Set
    End Property

    Public Property MinimumNumber() As Double
        Get
            Return _dMinimum
        End Get
        Set(ByVal dMinimum As Double)
            ' Setting any value, even 0, turns the lower bound on; there is no way to turn it off
            ' again.
            _dMinimum = dMinimum
            _bMinimumSet = True
        End Set
    End Property

    Public Property MaximumNumber() As Double
        Get
            Return _dMaximum
        End Get
        Set(ByVal dMaximum As Double)
            _dMaximum = dMaximum
            _bMaximumSet = True
        End Set
    End Property

    Public Property ZeroAllowed() As Boolean
        Get
            Return _bZeroAllowed
        End Get
        Set(ByVal bAllowZero As Boolean)
            _bZeroAllowed = bAllowZero
        End Set
    End Property

    Public Property NegativeAllowed() As Boolean
        Get
            Return _bNegativeAllowed
        End Get
        Set(ByVal bAllowNegative As Boolean)
            _bNegativeAllowed = bAllowNegative
        End Set
    End Property

    ''' <summary>
    ''' Holds the last validated value; it stays 0 until validation succeeds.
    ''' </summary>
    Public ReadOnly Property EnteredNumber() As Double
        Get
            Return _dEntered
        End Get
    End Property

    Public ReadOnly Property Successful() As Boolean
        Get
            Return _bSuccessful
        End Get
    End Property

#End Region

#Region "Formular Events"

    Private Sub frmNumberSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub


    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try
            ' Closes without validating, so Successful and EnteredNumber are left untouched.
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            If Me.ValidateNumber Then
                ' The form stays open on failure so the user can correct the entry after the
                ' message.
                Me.Close()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function ValidateNumber() As Boolean
        Try
            ' A number in the current culture's format is read first; otherwise Val reads leading
            ' digits only, so "12abc" gives 12 and an empty box gives 0.
            Dim dEntered As Double
            If Not Double.TryParse(Me.txtNumber.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, dEntered) Then dEntered = Val(Me.txtNumber.Text)
            ' The rules are checked in order (minimum, maximum, zero, negative) and the first
            ' failure returns. A value may pass a bound and still be rejected, e.g. with
            ' MinimumNumber = -5 and NegativeAllowed False, -3 passes the minimum check and then
            ' fails the negative check.
            If _bMinimumSet Then
                If dEntered < _dMinimum Then
                    _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If
            If _bMaximumSet Then
                If dEntered > _dMaximum Then
                    _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If
            If Not Me._bZeroAllowed Then
                If dEntered = 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If
            If Not Me._bNegativeAllowed Then
                If dEntered < 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            ' The result is stored only after every check has passed, so a rejected entry never
            ' overwrites an earlier accepted one.
            Me._dEntered = dEntered
            Me._bSuccessful = True
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Returning False after the error report keeps the form open instead of closing on an
            ' exception.
            Return False
        End Try
    End Function

#End Region

End Class
