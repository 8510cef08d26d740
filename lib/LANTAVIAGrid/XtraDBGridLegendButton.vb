''' <summary>
''' A button that opens a small window listing the row colours of its grid (the grid's
''' ColourCache: each value of ColourField and its colour).
''' </summary>
Public Class XtraDBGridLegendButton
    Inherits DevExpress.XtraEditors.SimpleButton

    Public Property Grid As XtraDBGrid
    Public Property LegendStartPosition As ILegendInfo.eLegendWindowStartupLocation = ILegendInfo.eLegendWindowStartupLocation.CenterScreen

    Public Sub New()
        MyBase.New()
        Me.Text = "?"
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' Runs after MyBase.OnClick, so Click handlers still fire; with no grid, or a missing or
        ' empty ColourCache, no window opens.
        If Grid Is Nothing OrElse Grid.ColourCache Is Nothing OrElse Grid.ColourCache.Count = 0 Then Exit Sub

        Using frmLegend As New Form
            frmLegend.Text = "Legend"
            frmLegend.FormBorderStyle = FormBorderStyle.FixedToolWindow
            frmLegend.ShowInTaskbar = False
            If LegendStartPosition = ILegendInfo.eLegendWindowStartupLocation.TopLeft Then
                frmLegend.StartPosition = FormStartPosition.Manual
                ' TopLeft puts the window on the owning form's corner, or at the screen origin
                ' when the button sits on no form.
                frmLegend.Location = If(Me.FindForm IsNot Nothing, Me.FindForm.Location, Point.Empty)
            Else
                frmLegend.StartPosition = FormStartPosition.CenterScreen
            End If
            ' Each cache entry takes a 22-pixel row: a swatch at x 8 and its key at x 34. With
            ' three entries iTop ends at 74, so the client height is 80.
            Dim iTop As Integer = 8
            For Each kvpColour As KeyValuePair(Of String, Color) In Grid.ColourCache
                frmLegend.Controls.Add(New Label With {.BackColor = kvpColour.Value, .Location = New Point(8, iTop), .Size = New Size(20, 16)})
                frmLegend.Controls.Add(New Label With {.Text = kvpColour.Key, .Location = New Point(34, iTop), .AutoSize = True})
                iTop += 22
            Next
            frmLegend.ClientSize = New Size(220, iTop + 6)
            ' Modal over the button's form; Using disposes the window and its labels once it
            ' closes.
            frmLegend.ShowDialog(Me.FindForm)
        End Using
    End Sub

End Class
