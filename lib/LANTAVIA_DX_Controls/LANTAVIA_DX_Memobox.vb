''' <summary>A MemoEdit that marks itself when Required or MinLength are not met.</summary>
Public Class LANTAVIA_DX_Memobox
    Inherits DevExpress.XtraEditors.MemoEdit

    Public Property Required As Boolean
    Public Property MinLength As Integer

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnValidating(e)
        Me.ErrorText = LengthError(Me.Text, Required, MinLength)
    End Sub

End Class

''' <summary>A memo box with a browse button beside it.</summary>
Public Class LANTAVIA_DX_Memobox_Advanced
    Inherits LANTAVIA_DX_Memobox

    Public Property BrowseButton As LANTAVIA_DX_Button

End Class
