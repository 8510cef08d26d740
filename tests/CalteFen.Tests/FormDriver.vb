''' <summary>
''' Drives the tool's forms as a user would: controls are found by name and buttons clicked, and
''' each modal box or dialog that opens meanwhile is handed to the next step (a box's text is
''' collected in Messages and the box closed). Boxes beyond the steps are closed too, so no test
''' waits on a modal window.
''' </summary>
Friend Class FormDriver

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _qSteps As New Queue(Of Action(Of Form))
    Private _frmLast As Form

    Public Shared Function Ctl(Of T As Control)(ByVal frmForm As Form, ByVal sName As String) As T
        Return CType(frmForm.Controls.Find(sName, True)(0), T)
    End Function

    Public Shared Sub SetText(ByVal frmForm As Form, ParamArray saNameValue() As String)
        For iCount As Integer = 0 To saNameValue.Length - 1 Step 2
            Ctl(Of Control)(frmForm, saNameValue(iCount)).Text = saNameValue(iCount + 1)
        Next
    End Sub

    ''' <summary>Shows the form with the messages of its own handler (if it has one) suppressed.</summary>
    Public Shared Function Shown(Of T As Form)(ByVal frmForm As T) As T
        Dim fiHandler As Reflection.FieldInfo = GetType(T).GetField("chlHandler", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If fiHandler IsNot Nothing Then CType(fiHandler.GetValue(frmForm), CentralHandlerLibrary.Handler).SuppressMessages = True
        frmForm.Show()
        Return frmForm
    End Function

    ''' <summary>A step that records the box's text and closes it.</summary>
    Public Function CloseBox() As Action(Of Form)
        Return Sub(frmBox) frmBox.Close()
    End Function

    ''' <summary>Clicks sButton on frmForm; the steps answer the modal windows it opens.</summary>
    Public Sub Click(ByVal frmForm As Form, ByVal sButton As String, ParamArray aSteps() As Action(Of Form))
        For Each actStep As Action(Of Form) In aSteps
            _qSteps.Enqueue(actStep)
        Next
        Using tmrPoll As New Timer With {.Interval = 100}
            AddHandler tmrPoll.Tick, AddressOf Poll
            tmrPoll.Start()
            Ctl(Of Button)(frmForm, sButton).PerformClick()
            tmrPoll.Stop()
        End Using
        Assert.Empty(_qSteps)
    End Sub

    Private Sub Poll(ByVal sender As Object, ByVal e As EventArgs)
        Dim frmTop As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If frmTop Is Nothing OrElse frmTop Is _frmLast Then Exit Sub
        _frmLast = frmTop

        Dim actStep As Action(Of Form) = If(_qSteps.Count > 0, _qSteps.Dequeue, CloseBox())
        If frmTop.GetType.Name.Contains("MessageBox") Then
            ' Mono draws the box's text itself; it is kept in a string field of the box.
            For Each fiField As Reflection.FieldInfo In frmTop.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                If fiField.FieldType Is GetType(String) AndAlso fiField.GetValue(frmTop) IsNot Nothing Then Messages.Add(CStr(fiField.GetValue(frmTop)))
            Next
        End If
        frmTop.BeginInvoke(actStep, frmTop)
    End Sub

End Class
