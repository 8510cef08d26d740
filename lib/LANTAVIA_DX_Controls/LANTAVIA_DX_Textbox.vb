''' <summary>
''' A TextEdit wearing the chosen theme that moves to the next field on Enter (unless
''' DisableMoveToNextField) and marks itself when Required or MinLength are not met.
''' </summary>
Public Class LANTAVIA_DX_Textbox
    Inherits DevExpress.XtraEditors.TextEdit

    Private _eTheme As enumTheme = enumTheme.Default

    Public Property DisableMoveToNextField As Boolean
    Public Property Required As Boolean
    Public Property MinLength As Integer

    Public Property Theme As enumTheme
        Get
            Return _eTheme
        End Get
        Set(ByVal Value As enumTheme)
            _eTheme = Value
            ApplyTheme(Me.LookAndFeel, Value)
        End Set
    End Property

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnValidating(e)
        Me.ErrorText = LengthError(Me.Text, Required, MinLength)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Handled Then Exit Sub
        If e.KeyCode = Keys.Enter AndAlso e.Modifiers = Keys.None AndAlso Not DisableMoveToNextField Then
            Dim frmParent As Form = Me.FindForm
            If frmParent IsNot Nothing Then frmParent.SelectNextControl(Me, True, True, True, True)
            e.Handled = True
        End If
    End Sub

End Class

Friend Module modValidation
    ''' <summary>The error to show for sText: empty when Required and MinLength are met.</summary>
    Friend Function LengthError(ByVal sText As String, ByVal bRequired As Boolean, ByVal iMinLength As Integer) As String
        Dim iLength As Integer = If(sText, "").Length
        If bRequired AndAlso iLength = 0 Then Return "A value is required."
        If iLength > 0 AndAlso iLength < iMinLength Then Return "At least " & iMinLength & " characters are required."
        Return ""
    End Function
End Module
