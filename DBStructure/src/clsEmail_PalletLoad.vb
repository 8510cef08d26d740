' Queues a pallet-load email and later builds its PDF attachment. CreateEmail loads the pallet
' load and its email template, reads receiver addresses from the PALLET_LOAD_EMAIL parameter set,
' fills the incoming log line through GetEmailLogLines and saves it. GetFilename turns the
' template filename into the PDF name kept in TextField3. GetMailAttachment later reads RefID and
' TextField3 back from the saved line, prints that PDF into a folder and attaches it. Errors in
' the email methods go to the connection's error handler instead of being thrown, so callers see
' only empty results or False.
Imports System.Net.Mail
Imports System.Net.Mime
Imports DBStructure.clsPalletLoad
Imports DBStructure.clsPalletLoadPrint
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces


Public Class clsEmail_PalletLoad
    Implements IDisposable

    ''' <summary>
    ''' Fills the caller's log line in place and returns a list holding just that one object, so the
    ''' saved row and the caller's reference are the same instance. An empty receiver list returns
    ''' an empty list and leaves the line untouched. An exception raised after the line was added
    ''' returns it partly filled.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typPalletLoad As cls_WMS_PalletLoad,
                                      ByVal lstEmailReceivers As List(Of String),
                                      ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                      ByVal typEmailLogLine As cls_EmailLogLines,
                                      ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstUnknownEmails As New List(Of cls_EmailLogLines)
        Try
            If lstEmailReceivers.Count < 1 Then Exit Try

            Dim sFilename As String = ""
            sFilename = GetFilename(typPalletLoad, typEmailTemplate, typConnection)

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typPalletLoad.LoadNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' Only the subject gets the <<LOADNO>> substitution; the HTML body is stored as
                ' the template has it. A subject of "Load <<LOADNO>> ready" with LoadNo L100
                ' becomes "Load L100 ready".
                .Subject = Replace(.Subject, "<<LOADNO>>", typPalletLoad.LoadNo)
                ' Both the line status and the group status start at the Ready value looked up for
                ' this connection.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Ready, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Ready, typConnection)
                ' TextField3 carries the PDF filename so that GetMailAttachment can print under
                ' the same name later.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
                ' The line is added before the receivers are attached, and it is the same object,
                ' so addresses added below still appear in the returned list.
                lstUnknownEmails.Add(typEmailLogLine)
                For Each sEmail As String In lstEmailReceivers
                    ' Blank or whitespace-only entries are reported with the load's ID and
                    ' skipped; no duplicate check is made here.
                    If sEmail.Trim = "" Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_31", typPalletLoad.ID, sEmail)))
                        Continue For
                    End If
                    .AddNewAddress(sEmail, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Ready))
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return lstUnknownEmails
    End Function


    ''' <summary>
    ''' Returns True only when the log line list was saved. A failed template check, an empty
    ''' receiver list or any exception returns False. The pallet load is found through the log
    ''' line's RefID.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim b As Boolean = False
        Try
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typPalletLoad As cls_WMS_PalletLoad
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim lstReceiverEmails As List(Of String)


            typPalletLoad = clsPalletLoad.GetWMS_PalletLoad(typEmailLogLine.RefID, typConnection)
            GC.Collect() : GC.Collect()
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.WMS_PalletLoad, typPalletLoad.ID, typConnection, False)
            GC.Collect() : GC.Collect()
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Return False

            lstReceiverEmails = GetPalletLoadEmails(typConnection)
            ' With no configured receivers an error is logged and nothing is saved.
            If lstReceiverEmails.Count < 1 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("EmailTemplate_32"))
                Return False
            End If

            lstEmailLogLines = GetEmailLogLines(typPalletLoad, lstReceiverEmails, typEmailTemplate, typEmailLogLine, typConnection)

            b = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)

            ' The save result is already held in b, so clearing the references and lists
            ' afterwards does not change the return value.
            typPalletLoad = Nothing
            lstReceiverEmails.Clear() : lstReceiverEmails = Nothing
            typEmailTemplate = Nothing
            lstEmailLogLines.Clear()

            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Each row of the PALLET_LOAD_EMAIL parameter dataset gives one address from its Description
    ''' column. An empty dataset, any other non-False result from DatasetIsEmpty, or an exception
    ''' all yield an empty list.
    ''' </summary>
    Private Shared Function GetPalletLoadEmails(ByVal typConnection As IConnectionVars) As List(Of String)
        Dim lstReceiverEmails As New List(Of String)
        Try
            Dim tblTable As DataTable
            Dim oDS As DataSet

            oDS = typConnection.prmParameters.GetParamDataset("PALLET_LOAD_EMAIL", True)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(oDS)
                Case TrueFalseErrorType.False
                    tblTable = oDS.Tables(0)
                    For i As Integer = 0 To tblTable.Rows.Count - 1
                        lstReceiverEmails.Add(tblTable.Rows(i)("Description").ToString)
                    Next
                Case TrueFalseErrorType.Empty
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return lstReceiverEmails
    End Function

    ''' <summary>
    ''' Substitutes &lt;&lt;LOADNO&gt;&gt; in the template filename and appends .pdf, so
    ''' "Load_&lt;&lt;LOADNO&gt;&gt;" with LoadNo L100 gives "Load_L100.pdf". The extension is
    ''' appended even when the template already ends in .pdf. On an exception an empty string is
    ''' returned.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typPalletLoad As cls_WMS_PalletLoad, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars) As String
        Dim sFilename As String = ""
        Try
            sFilename = Replace(typEmailTemplate.Filename, "<<LOADNO>>", typPalletLoad.LoadNo) & ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sFilename
    End Function


    ''' <summary>
    ''' Prints the pallet load named by RefID to a PDF in sOutputFolder under the TextField3 name,
    ''' then attaches that file. The attachment path is plain concatenation, so sOutputFolder needs
    ''' its trailing separator: "out\" and "Load_L100.pdf" give "out\Load_L100.pdf". A failed print
    ''' returns an empty list.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Attachment)
        Dim lstAttachments As New List(Of Attachment)
        Try
            Dim b As Boolean = False
            Dim lngPalletLoadGuid As Long = 0
            Dim sFilename As String = ""
            lngPalletLoadGuid = typEmailLogLines.RefID
            sFilename = typEmailLogLines.TextField3

            Dim oPrint As New clsPalletLoadPrint
            b = oPrint.PrintPalletLoadToPDF(lngPalletLoadGuid, sOutputFolder, sFilename, typConnection)
            oPrint.Dispose()
            If b = True Then
                Dim oData As Attachment
                oData = New Attachment(sOutputFolder & sFilename)
                lstAttachments.Add(oData)
                oData = Nothing
            End If
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return lstAttachments
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The block is empty, so disposing releases nothing; only the flag changes.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
