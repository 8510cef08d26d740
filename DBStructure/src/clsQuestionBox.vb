''' <summary>
''' Builds a modal question form with caller-supplied buttons and returns the form's button
''' response. It sizes the form to the message, lays out the buttons, centres them when they fit,
''' then shows the form. The response is read before the form is disposed.
''' </summary>
Public Class clsQuestionBox
    Public Shared Function Load(ByVal sMessage As String, ByVal bShowCancel As Boolean, _
                                ByVal sHeading As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal ParamArray sButtonText() As String) As Integer
        Dim iButton As Integer
        Dim oQuestionBox As frmQuestionBox = Nothing
        Try
            ' With no button captions there is nothing to choose, so no form is created.
            If sButtonText.Length = 0 Then Return -1
            Dim iLeft As Integer = 10
            oQuestionBox = New frmQuestionBox
            oQuestionBox.ConnectionObject = typConnection
            oQuestionBox.Size = New Size(300, 150)
            oQuestionBox.Text = sHeading
            oQuestionBox.LoadMessage(sMessage)
            '--------------------------------------------------------
            If oQuestionBox.lblMessage.Right > oQuestionBox.MinFormWidth - 25 Then
                'Resize the form to fit the text:
                If oQuestionBox.lblMessage.Width > oQuestionBox.MaxFormWidth - 25 Then
                    Dim lng As Integer
                    ' A message too wide for the form is wrapped at a fixed width. With
                    ' MaxFormWidth 500 and a label 1000 wide, Int(1000 / 475) + 1 = 3 rows of 20
                    ' pixels, giving a height of 60.
                    lng = (Int(oQuestionBox.lblMessage.Width / (oQuestionBox.MaxFormWidth - 25)) + 1) * 20
                    oQuestionBox.lblMessage.AutoSize = False
                    oQuestionBox.lblMessage.Width = oQuestionBox.MaxFormWidth - 25
                    oQuestionBox.lblMessage.Height = lng
                    oQuestionBox.Width = oQuestionBox.MaxFormWidth
                Else
                    oQuestionBox.Width = oQuestionBox.lblMessage.Width + 25
                End If
            Else
                ' A message narrower than the minimum width is centred within that width.
                oQuestionBox.lblMessage.Left = Int((oQuestionBox.MinFormWidth - 25 - oQuestionBox.lblMessage.Width) / 2)
            End If
            oQuestionBox.LoadButtons(bShowCancel, iLeft, sButtonText)
            If oQuestionBox.TotalButtonWidth < oQuestionBox.Width Then
                ' Buttons are centred only when they fit; otherwise they keep the starting left
                ' offset of 10.
                iLeft = Int((oQuestionBox.Width - oQuestionBox.TotalButtonWidth) / 2)
                oQuestionBox.RepositionButtons(bShowCancel, iLeft, sButtonText.Length + 1)
            End If
            oQuestionBox.lblSpacer.Top = oQuestionBox.ButtonBottom
            oQuestionBox.ShowDialog()
            iButton = oQuestionBox.ButtonResponse
            oQuestionBox.Dispose()
            oQuestionBox = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            If oQuestionBox IsNot Nothing Then oQuestionBox.Dispose()
        End Try
        ' If an exception occurs before the response is read, the default value 0 is returned.
        Return iButton
    End Function
End Class
