' Shows a message with a row of response buttons built at run time and records which one was
' clicked. LoadMessage must run first: it fills the label and sets the top edge that LoadButtons
' uses to lay buttons out left to right. LoadButtons also tracks the row's total width and lowest
' edge. RepositionButtons can later shift the row sideways. A click stores the button's Tag in
' ButtonResponse and closes the form.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Windows.Forms

Public Class frmQuestionBox
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' -1 is also the Tag given to the cancel button, so closing the form without pressing a
    ''' response button reads the same as pressing cancel.
    ''' </summary>
    Private _iButtonResponse As Integer = -1 ' initialize as cancel
    Private btnResponse As Button
    Private _iButtonTop As Integer
    Private _iButtonLeft As Integer
    Private _iTotalButtonWidth As Integer
    Private _iButtonBottom As Integer
    Private _iMinFormWidth As Integer = 300 ' make 300 the minimum width
    Private _iMaxFormWidth As Integer = 600 ' make 600 the maximum width
    ''' <summary>
    ''' Used for the message lookup and for error reporting, so it must be set before any other
    ''' method runs; even the Catch blocks call through it.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    '''''''''''''''''''''''''''''''''''''''' Properties '''''''''''''''''''''''''''''''''''''
    Public Property ConnectionObject As IConnectionVars
        Get
            Return _typConnection
        End Get
        Set(ByVal Value As IConnectionVars)
            _typConnection = Value
        End Set
    End Property
    Public Property MinFormWidth As Integer
        Get
            Return _iMinFormWidth
        End Get
        Set(ByVal Value As Integer)
            _iMinFormWidth = Value
        End Set
    End Property
    Public Property MaxFormWidth As Integer
        Get
            Return _iMaxFormWidth
        End Get
        Set(ByVal Value As Integer)
            _iMaxFormWidth = Value
        End Set
    End Property
    Public Property TotalButtonWidth As Integer
        Get
            Return _iTotalButtonWidth
        End Get
        Set(ByVal Value As Integer)
            _iTotalButtonWidth = Value
        End Set
    End Property
    Public Property ButtonBottom As Integer
        Get
            Return _iButtonBottom
        End Get
        Set(ByVal Value As Integer)
            _iButtonBottom = Value
        End Set
    End Property
    Public ReadOnly Property ButtonResponse As Integer
        Get
            Return _iButtonResponse
        End Get
    End Property
    '''''''''''''''''''''''''''''''''''''''''' Functions/Subs '''''''''''''''''''''''''''''''''''
    Private Sub frmQuestionBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    Public Sub LoadMessage(ByVal sMessage As String)
        Try
            With lblMessage
                .Text = _typConnection.chlHandler.GetMLMessage(sMessage, New String() {})
                ' An empty lookup result falls back to the raw text passed in, so untranslated
                ' messages still show.
                If .Text = "" Then .Text = sMessage
                ' Places the button row 30 pixels below the label; LoadButtons reads this value.
                _iButtonTop = .Bottom + 30
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    Public Sub LoadButtons(ByVal bShowCancel As Boolean, ByVal iStartLeft As Integer, ByVal sButtonText() As String)
        Dim iIndex As Integer
        Try
            _iButtonLeft = iStartLeft
            _iButtonBottom = 0
            ' An empty array creates no response buttons, leaving at most the cancel button.
            For iIndex = 0 To sButtonText.Length - 1
                btnResponse = New Button
                With btnResponse
                    .Name = "btnResponse_" & (iIndex + 1).ToString
                    .Left = _iButtonLeft
                    .Top = _iButtonTop
                    .AutoSize = True
                    .Text = sButtonText(iIndex)
                    ' After AutoSize fits the text, the width is held between 72 and 160 at a
                    ' fixed height of 24: a natural width of 50 becomes 72 and one of 200 becomes
                    ' 160.
                    If .Width > 160 Then
                        .AutoSize = False
                        .Width = 160
                        .Height = 24
                    ElseIf .Width < 72 Then
                        .AutoSize = False
                        .Width = 72
                        .Height = 24
                    End If
                    ' One-based position of the button, returned as ButtonResponse when it is
                    ' clicked.
                    .Tag = iIndex + 1
                    _iButtonLeft = .Right + 4
                    ' Each button adds its width plus a 4 pixel gap; the trailing gap is taken off
                    ' after the loop, so three 72-wide buttons give 3*76-4 = 224.
                    _iTotalButtonWidth += .Width + 4
                    ' Keeps the lowest bottom edge of the row in ButtonBottom.
                    If .Bottom > _iButtonBottom Then _iButtonBottom = .Bottom
                End With
                AddHandler btnResponse.Click, AddressOf btnResponse_Click
                Me.Controls.Add(btnResponse)
            Next
            If bShowCancel Then
                With btnCancel
                    .Visible = True
                    .Left = _iButtonLeft
                    .Top = _iButtonTop
                    .Tag = -1
                    _iButtonLeft = .Right + 4
                    _iTotalButtonWidth += .Width + 4
                    If .Bottom > _iButtonBottom Then _iButtonBottom = .Bottom
                End With
                AddHandler btnCancel.Click, AddressOf btnResponse_Click
            End If
            _iTotalButtonWidth -= 4
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    Public Sub RepositionButtons(ByVal bShowCancel As Boolean, ByVal iStartLeft As Integer, ByVal iButtonCount As Integer)
        Dim iIndex As Integer
        Dim btnReposition As Button
        Try
            _iButtonLeft = iStartLeft
            For iIndex = 1 To iButtonCount
                ' Finds buttons by the same "btnResponse_n" names that LoadButtons gives them;
                ' names that are not found are skipped and leave no gap.
                btnReposition = clsCommonFunctions.GetControlByName("btnResponse_" & iIndex.ToString, Me, _typConnection)
                If Not IsNothing(btnReposition) Then
                    With btnReposition
                        ' Only Left changes; each button keeps its width and the 4 pixel spacing
                        ' is reapplied.
                        .Left = _iButtonLeft
                        _iButtonLeft = .Right + 4
                    End With
                End If
            Next
            If bShowCancel Then
                With btnCancel
                    .Left = _iButtonLeft
                    _iButtonLeft = .Right + 4
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
    Private Sub btnResponse_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Val turns the Tag into a number, giving 1 to n for response buttons and -1 for
            ' cancel.
            _iButtonResponse = Val(CType(sender, Button).Tag)
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
End Class
