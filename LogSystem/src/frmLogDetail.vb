''' <summary>
''' One log entry in full, opened from frmLogViewer; Previous and Next move the viewer's
''' selection (newer and older entries) and show the entry selected there.
''' </summary>
Public Class frmLogDetail
    Inherits Form

    ''' <summary>
    ''' This is the viewer whose selection Previous and Next move. It must be set before either
    ''' button is clicked, because both handlers call it directly.
    ''' </summary>
    Friend frmParentObject As frmLogViewer
    Private _typLogInfo As LogInformationType

    Private lblType As New Label With {.Location = New Point(10, 10), .AutoSize = True}
    Private lblDateTime As New Label With {.Location = New Point(10, 32), .AutoSize = True}
    Private lblSource As New Label With {.Location = New Point(10, 54), .AutoSize = True}
    ''' <summary>
    ''' The description box is anchored on all four sides, so it takes up any change in the form's
    ''' size while the buttons below stay pinned to the bottom edge.
    ''' </summary>
    Private txtDescription As New TextBox With {.Location = New Point(10, 78), .Size = New Size(460, 200), .Multiline = True, .ReadOnly = True,
                                                .ScrollBars = ScrollBars.Vertical, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Private WithEvents btnPrevious As New Button With {.Text = "&Previous", .Location = New Point(10, 288), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
    Private WithEvents btnNext As New Button With {.Text = "&Next", .Location = New Point(95, 288), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
    ''' <summary>
    ''' This button has DialogResult Cancel and is the form's CancelButton, so Escape presses it
    ''' too.
    ''' </summary>
    Private WithEvents btnClose As New Button With {.Text = "&Close", .Location = New Point(395, 288), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Log Detail"
        Me.ClientSize = New Size(480, 320)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.CancelButton = btnClose
        Me.Controls.AddRange(New Control() {lblType, lblDateTime, lblSource, txtDescription, btnPrevious, btnNext, btnClose})
    End Sub

    Friend Property LogInfo As LogInformationType
        Get
            Return _typLogInfo
        End Get
        Set(ByVal Value As LogInformationType)
            ' Storing the entry and redrawing straight away keeps the controls in step with
            ' LogInfo. The navigation buttons rely on this and simply assign the viewer's new
            ' entry.
            _typLogInfo = Value
            ShowLogInfo()
        End Set
    End Property

    Private Sub ShowLogInfo()
        Try
            With _typLogInfo
                lblType.Text = "Type: " & GetLogTypeDescription(.LogType)
                lblDateTime.Text = "Date/Time: " & .DateAndTime.ToString()
                lblSource.Text = "Source: " & .Source
                txtDescription.Text = .Description
                ' The first entry disables Previous and the last disables Next, so the buttons
                ' cannot ask the viewer to move past either end of its list.
                btnPrevious.Enabled = Not .FirstLog
                btnNext.Enabled = Not .LastLog
            End With
        Catch ex As Exception
            ' A failure part-way through leaves the fields already set showing the new entry and
            ' the rest still showing the previous one.
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevious.Click
        LogInfo = frmParentObject.GetPreviousLogInfo()
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        LogInfo = frmParentObject.GetNextLogInfo()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
