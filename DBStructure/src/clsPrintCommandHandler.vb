Imports DevExpress.XtraPrinting
Imports LANTAVIA.Interfaces

''' <summary>
''' Takes over the preview's "send by e-mail" commands for a printed form: the document goes out
''' as a PDF attachment through the company's mail server (clsMail), addressed as the form's
''' printing options say, instead of through a mail program on the PC. With bShowSaveAsDialog the
''' preview's own command runs instead (the user picks the file first).
''' </summary>
Public Class clsPrintCommandHandler
    Implements ICommandHandler

    Private ReadOnly _bShowSaveAsDialog As Boolean
    Private ReadOnly _typConnection As IConnectionVars
    Private ReadOnly _typPrintingOptions As Print_Preview.PrintingOptions

    Public Sub New(ByVal bShowSaveAsDialog As Boolean, ByVal typConnection As IConnectionVars, ByVal typPrintingOptions As Print_Preview.PrintingOptions)
        _bShowSaveAsDialog = bShowSaveAsDialog
        _typConnection = typConnection
        _typPrintingOptions = typPrintingOptions
    End Sub

    Public Function CanHandleCommand(ByVal command As PrintingSystemCommand, ByVal printControl As Object) As Boolean Implements ICommandHandler.CanHandleCommand
        Return Not _bShowSaveAsDialog AndAlso (command = PrintingSystemCommand.SendPdf OrElse command = PrintingSystemCommand.SendFile)
    End Function

    Public Sub HandleCommand(ByVal command As PrintingSystemCommand, ByVal args As Object(), ByVal printControl As Object, ByRef handled As Boolean) Implements ICommandHandler.HandleCommand
        Try
            If Not CanHandleCommand(command, printControl) Then Exit Sub
            Dim objPrintingSystem As PrintingSystemBase = TryCast(CallByName(printControl, "PrintingSystem", CallType.Get), PrintingSystemBase)
            If objPrintingSystem Is Nothing Then Exit Sub

            Dim stmDocument As New IO.MemoryStream
            objPrintingSystem.ExportToPdf(stmDocument)
            stmDocument.Position = 0
            Dim sFileName As String = If(_typPrintingOptions.ExportOptions.Filename <> "", _typPrintingOptions.ExportOptions.Filename, "Document")
            If Not sFileName.ToLower.EndsWith(".pdf") Then sFileName &= ".pdf"
            Dim lstAttachments As New List(Of System.Net.Mail.Attachment) From {New System.Net.Mail.Attachment(stmDocument, sFileName, "application/pdf")}

            Dim typMail As New clsMail(clsEmailServer.GetSMTPServer(_typConnection).Trim, _typConnection)
            With _typPrintingOptions.Email
                If typMail.SendMail(.Subject, .Body, typMail.From, .Receiver, .CC, .BCC, .IsHtmlMail, lstAttachments) Then
                    handled = True
                Else
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typMail.ErrorException, MsgBoxStyle.Critical)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
