' Text-entry dialog: the caller sets the header and label, shows the form, and reads Successful
' and EnteredText afterwards. The select button closes the form only when ValidateText accepts the
' box contents; the exit button closes it without storing anything. Failures and exceptions are
' reported through the connection's handlers.
Imports LANTAVIA.Interfaces

Public Class frmTextSelection

#Region "Constructor"

    Public Sub New(ByVal typConnection As IConnectionVars)
        ' Dieser Aufruf ist für den Designer erforderlich.
        _typConnection = typConnection
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

#End Region

#Region "Members"

    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Stays Nothing until a text has been accepted.
    ''' </summary>
    Private _sEntered As String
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
            Return Me.lblText.Text
        End Get
        Set(ByVal sText As String)
            Me.lblText.Text = sText
        End Set
    End Property

    Public ReadOnly Property EnteredText() As String
        Get
            Return _sEntered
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
            ' Closes without validating, so Successful stays False.
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            If Me.ValidateText Then
                ' The form stays open on failure so the user can edit the text.
                Me.Close()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function ValidateText() As Boolean
        Try
            ' The shared validator gets the text box, the label caption, the enValTSpecial rule
            ' and the connection. Any False result returns at once, before the text is stored or
            ' Successful is set.
            If Not clsCommonFunctions.ValidateStdText(Me.txtText, Me.lblText.Text, LANTAVIA.Enums.eValStdText.enValTSpecial, _typConnection) Then Return False
            Me._sEntered = Me.txtText.Text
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
