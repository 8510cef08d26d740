' Dialog that asks the user for one value, either free text or a number, and hands it back to the
' caller once the form closes. The caller sets ConnectionObject, the wording and the validation
' flags before showing the form, then reads CancelPressed and StandardValue afterwards. Save runs
' ValidateForm through SaveValue and closes the form only if both succeed. Cancel, or any close
' without a successful save, leaves CancelPressed True. Validation messages and exceptions are
' reported through the connection's handler.
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports LANTAVIA_DX_Controls.LANTAVIADataValidation
Imports LANTAVIA.Enums

Public Class frmGetValue : Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Holds the accepted value and is written only by SaveValue, so it stays empty when the dialog
    ''' is cancelled.
    ''' </summary>
    Private _sStandardValue As String = ""
    Private _bStandardNumeric As Boolean
    Private _bZeroAllowed As Boolean = True
    Private _bNegativeAllowed As Boolean = True
    Private _bBlankAllowed As Boolean
    Private _bCancelPressed As Boolean
    Private _bSavePressed As Boolean
    Private _bMessageShown As Boolean
    ''' <summary>
    ''' Every Catch block and the textbox setup call through this, so it must be assigned before the
    ''' form loads.
    ''' </summary>
    Private _typConnection As IConnectionVars

    Public Property ConnectionObject() As IConnectionVars
        Get
            Return _typConnection
        End Get
        Set(ByVal Value As IConnectionVars)
            _typConnection = Value
        End Set
    End Property

    Public WriteOnly Property Heading() As String
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    Public WriteOnly Property Message() As String
        Set(ByVal Value As String)
            lblMessage.Text = Value
            lblMessage.Visible = True
            _bMessageShown = True
            ' Puts the value row 3 pixels below the message, whether or not StandardLabel was set
            ' first.
            lblStandard.Top = lblMessage.Bottom + 3
            txtStandard.Top = lblStandard.Top
        End Set
    End Property

    Public WriteOnly Property StandardLabel() As String
        Set(ByVal Value As String)
            lblStandard.Text = Value
            lblStandard.Visible = True
            txtStandard.Visible = True
            ' With no message shown, the value row moves up into the message label's place so no
            ' gap is left.
            If Not _bMessageShown Then
                lblStandard.Top = lblMessage.Top
                txtStandard.Top = lblStandard.Top
            End If
        End Set
    End Property

    Public WriteOnly Property StandardNumeric() As Boolean
        Set(ByVal Value As Boolean)
            _bStandardNumeric = Value
            ' The numeric flag also right-aligns the entry box, the usual layout for numbers.
            If _bStandardNumeric Then txtStandard.TextAlign = HorizontalAlignment.Right
        End Set
    End Property

    Public WriteOnly Property ZeroAllowed() As Boolean
        Set(ByVal Value As Boolean)
            _bZeroAllowed = Value
        End Set
    End Property

    Public WriteOnly Property NegativeAllowed() As Boolean
        Set(ByVal Value As Boolean)
            _bNegativeAllowed = Value
        End Set
    End Property

    Public WriteOnly Property BlankAllowed() As Boolean
        Set(ByVal Value As Boolean)
            _bBlankAllowed = Value
        End Set
    End Property

    Public ReadOnly Property CancelPressed() As Boolean
        Get
            Return _bCancelPressed
        End Get
    End Property

    Public ReadOnly Property StandardValue() As String
        Get
            Return _sStandardValue
        End Get
    End Property

#Region "Form Load Event"

    Private Sub frmGetValue_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Call InitialiseTextboxes()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Initialise Textboxes"

    Private Sub InitialiseTextboxes()

        Try

            ' The handler held by the connection object is cast to the concrete Handler type the
            ' advanced textbox expects.
            txtAdvanced.CentralHandler = CType(_typConnection.chlHandler, Handler)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Form Closed Event"

    Private Sub frmGetValue_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        Try

            ' Closing the form any other way than a successful save, such as the title-bar close
            ' button, counts as a cancel.
            If Not _bSavePressed Then _bCancelPressed = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Cancel Button Click Event"

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Try

            _bCancelPressed = True
            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Save Button Click Event"

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Try

            If SaveValue() Then
                ' The save flag is set before Close so the Closed handler does not mark the dialog
                ' as cancelled.
                _bSavePressed = True
                Me.Close()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Save Value"

    Private Function SaveValue() As Boolean

        Dim bOK As Boolean = False

        Try

            If ValidateForm() Then

                If txtStandard.Visible Then

                    If _bStandardNumeric Then

                        ' Passing the text through Val stores a normalised number, so "12.50" is
                        ' stored as "12.5" and "007" as "7".
                        _sStandardValue = Val(txtStandard.Text).ToString
                    Else

                        ' Text values are stored exactly as typed, with no trimming, even though
                        ' the blank check in ValidateForm trims.
                        _sStandardValue = txtStandard.Text
                    End If
                End If

                bOK = True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (bOK)

    End Function

#End Region

#Region "Validate Form"

    Private Function ValidateForm() As Boolean

        ValidateForm = False
        Dim bOK As Boolean = False

        Try

            ' The checks run only when the value box is visible, and each failure shows a message,
            ' puts focus back in the box and returns False at once.
            If txtStandard.Visible Then

                bOK = True

                If _bStandardNumeric Then
                    ' The numeric check runs before the range check so Val is only used on text
                    ' that IsNumeric accepts.
                    If Not IsNumeric(txtStandard.Text) Then
                        _typConnection.chlHandler.MLMsg_Handler("stdNotNumeric", MsgBoxStyle.Exclamation, lblStandard.Text)
                        txtStandard.Focus()
                        Return (False)
                    End If
                    ' With ZeroAllowed False the entry "0" is rejected, and with NegativeAllowed
                    ' False the entry "-5" is rejected (Val gives -5, which is below 0).
                    If (Not _bZeroAllowed And Val(txtStandard.Text) = 0) Or (Not _bNegativeAllowed And Val(txtStandard.Text) < 0) Then
                        _typConnection.chlHandler.MLMsg_Handler("stdInvalidValue", MsgBoxStyle.Exclamation, lblStandard.Text)
                        txtStandard.Focus()
                        Return (False)
                    End If
                Else
                    ' The text is trimmed first, so an entry of only spaces counts as blank and is
                    ' rejected unless BlankAllowed is True.
                    If Not _bBlankAllowed And txtStandard.Text.Trim = "" Then
                        _typConnection.chlHandler.MLMsg_Handler("stdInvalidValue", MsgBoxStyle.Exclamation, lblStandard.Text)
                        txtStandard.Focus()
                        Return (False)
                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception during validation always makes the save fail, so the form stays open.
            bOK = False
        End Try

        Return (bOK)

    End Function

#End Region


End Class
