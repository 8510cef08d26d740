Imports System.IO
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The server's e-mail processor: sends the e-mails queued in each database's e-mail log. A pass
''' turns the Outstanding log lines into Waiting e-mails (DBStructure.clsEmailLog), then sends the
''' Waiting lines, at most EMAIL_SENDLIMIT of them (0: all), and marks each line Completed or
''' Rejected. Passes repeat EMAIL_TIMELIMIT seconds after the last one ended (60 when unset).
''' </summary>
Public Class clsMailServer

    Private Const cDefaultInterval_Seconds As Integer = 60

    Private _tmrMail As Threading.Timer

    ''' <summary>
    ''' Starts the passes on a timer of their own; a second call leaves them running.
    ''' </summary>
    Public Sub Start()
        If _tmrMail IsNot Nothing Then Exit Sub
        _tmrMail = New Threading.Timer(AddressOf ProcessMail, Nothing, TimeSpan.Zero, Threading.Timeout.InfiniteTimeSpan)
    End Sub

    Private Sub ProcessMail(ByVal objState As Object)
        Dim iInterval_Seconds As Integer = cDefaultInterval_Seconds
        For Each sDBCode As String In clsServerConnection.DatabaseCodes()
            Dim typConnection As IConnectionVars = clsServerConnection.Open(sDBCode)
            If typConnection Is Nothing Then Continue For
            Try
                SendWaitingMail(typConnection)
                If DBStructure.clsEmailServer.GetEmailTimeLimit(typConnection) > 0 Then iInterval_Seconds = DBStructure.clsEmailServer.GetEmailTimeLimit(typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Finally
                Multicompany.clsMulticompany.CloseConnection(typConnection)
            End Try
        Next
        _tmrMail.Change(TimeSpan.FromSeconds(iInterval_Seconds), Threading.Timeout.InfiniteTimeSpan)
    End Sub

    ''' <summary>
    ''' One pass over the database of typConnection; returns the number of e-mails sent. In testing
    ''' mode every e-mail goes to the test receiver only, and waits while there is none.
    ''' </summary>
    Friend Shared Function SendWaitingMail(ByVal typConnection As IConnectionVars) As Integer
        Dim iSent As Integer = 0
        Using typEmailLog As New DBStructure.clsEmailLog(typConnection)
            typEmailLog.CreateOutstandingEmail()

            Dim dtsLines As DataSet = DBStructure.clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Waiting, typConnection)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) <> TrueFalseErrorType._False Then Return 0

            Dim iSendLimit As Integer = DBStructure.clsEmailServer.GetEmailSendLimit(typConnection)
            Dim sOutputFolder As String = Path.Combine(Path.GetTempPath, "LANTAVIA Mail") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(sOutputFolder)
            For iRow As Integer = 0 To dtsLines.Tables(0).Rows.Count - 1
                If iSendLimit > 0 AndAlso iRow >= iSendLimit Then Exit For

                Dim typLine As LANTAVIA.Entities.cls_EmailLogLines = DBStructure.clsEmailLogLines.Populate_EmailLogLines(dtsLines, typConnection, iRow)
                Dim sTo As String = String.Join(";", typLine.Addresses.Select(Function(typAddress) typAddress.EmailAddress))
                Dim sCC As String = typLine.CC
                Dim sBCC As String = typLine.BCC
                If DBStructure.clsTestingMode.TestingMode Then
                    sTo = DBStructure.clsTestingMode.Email.Receiver
                    sCC = ""
                    sBCC = ""
                    If sTo = "" Then Continue For
                End If

                Dim bSent As Boolean = False
                If sTo.Trim <> "" Then
                    Dim lstAttachments As List(Of Net.Mail.Attachment) = typEmailLog.GetEmailAttachment(sOutputFolder, typLine)
                    Dim typMail As New DBStructure.clsMail(DBStructure.clsEmailServer.GetSMTPServer(typConnection), typConnection)
                    bSent = typMail.SendMail(typLine.Subject, typLine.Emailbody, typLine.Sender, sTo, sCC, sBCC, True, lstAttachments)
                    If Not bSent Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typMail.ErrorException, MsgBoxStyle.Critical)
                    For Each attFile As Net.Mail.Attachment In lstAttachments
                        attFile.Dispose()
                    Next
                End If

                DBStructure.clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(typLine.ID, If(bSent, EnumEmailLogDetailStatus.Completed, EnumEmailLogDetailStatus.Rejected), typConnection)
                DBStructure.clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(typLine.ID, typConnection)
                If bSent Then iSent += 1
            Next
        End Using
        Return iSent
    End Function

End Class
