' Builds the print, e-mail and export settings (PrintingOptions) for financial documents such as
' invoices, credit notes, statements, receipts, creditor payments, purchase orders, quotes and
' pro-forma invoices. Each public getter loads the document's record and an e-mail template, then
' calls SetCloudEmailPrintingOptions, which uses Cloud_Email to decide whether server-side sending
' is on and fills in the SMTP settings. It then fills the subject, body, receiver and export
' filename by swapping template placeholders for record values through ReplaceInternalVariable or
' InterpolateStringForCreditorPayment. The class holds no state between calls. Every method
' reports exceptions through the connection's Err_Handler and returns a fallback value instead of
' throwing.
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Print_Preview
''' <summary>
''' Every member is Shared and works only on its arguments and the lookups they reach, so callers
''' never create an instance. All errors go to typConnection.chlHandler.Err_Handler with the current
''' method's name.
''' </summary>
Public Class clsPrintingOption
    ''' <summary>
    ''' Replaces every match of sFind in sSource with sReplacement, ignoring case, and logs any
    ''' error rather than passing it on. Most getters below build subjects, bodies and filenames as
    ''' a chain of calls to this method, each step feeding its result into the next.
    ''' </summary>
    Public Shared Function ReplaceInternalVariable(ByVal sSource As String,
                                            ByVal sFind As String,
                                            ByVal sReplacement As String,
                                            ByVal typConnection As IConnectionVars) As String

        ' Seeding the result with the source means a failed replace still hands back the original
        ' text. The caller then goes on with the placeholder left in place.
        Dim sReturn As String = sSource
        Try
            ' vbTextCompare makes the search case-insensitive. For example, "Invoice %invoiceno%"
            ' with sFind "%InvoiceNo%" and sReplacement "1001" gives "Invoice 1001".
            sReturn = Replace(sSource, sFind, sReplacement, , , vbTextCompare)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns True only when cloud e-mail is switched on and the SMTP, sender and user settings
    ''' were filled without error. ByRef lets the method swap a Nothing argument for a new
    ''' PrintingOptions that the caller then holds.
    ''' </summary>
    Public Shared Function SetCloudEmailPrintingOptions(ByRef typPrintingOptions As PrintingOptions,
                                           typConnection As IConnectionVars) As Boolean
        Try
            ' The setting is read before the Nothing check. Whatever the outcome, the caller
            ' always ends up holding a non-Nothing options object.
            Dim bIsCloudEmail As Boolean = Cloud_Email(typConnection)
            If typPrintingOptions Is Nothing Then
                typPrintingOptions = New PrintingOptions
            End If
            ' With cloud e-mail off, the flag is cleared and no SMTP fields are touched, so only
            ' IsCloudEmail is changed.
            If Not bIsCloudEmail Then
                If Not IsNothing(typPrintingOptions) Then
                    typPrintingOptions.EmailSend.IsCloudEmail = False
                End If
                Return False
            End If

            ' This default only holds until a getter applies a template. The getters overwrite
            ' ShowSaveAsDialogBeforeMailing, either with the template's flag or with False.
            typPrintingOptions.Email.ShowSaveAsDialogBeforeMailing = True
            With typPrintingOptions.EmailSend
                .IsCloudEmail = True
                ' The configured server name is trimmed and passed to clsMail. The value clsMail
                ' exposes then replaces it on the next line, so the stored server is the one
                ' clsMail settled on.
                .SMTPServer = clsEmailServer.GetSMTPServer(typConnection).Trim
                Dim typMail As New clsMail(.SMTPServer, typConnection)
                .SMTPServer = typMail.SMTPServer
                ' From, SSL, credentials and port all come from the same clsMail instance, which
                ' keeps the send settings consistent with the chosen server.
                .From = typMail.From
                .EnableSSL = typMail.EnableSSL
                .Credentials = typMail.Credentials
                .Port = typMail.Port
                ' The address belongs to the signed-in user (chlHandler.UserID) and is looked up
                ' on each call.
                .UserEmail = clsUser.GetUserEmail(typConnection.chlHandler.UserID, typConnection)

                ' The value is cleared first so that an object reused from an earlier call does
                ' not keep an old test receiver once testing mode is off.
                .TestOnlyEmail = ""
                If clsTestingMode.TestingMode Then
                    ' In testing mode the receiver comes from the SYS_PREFERENCES parameter
                    ' TEST_EMAIL_RECEIVER, read from TextField1 and trimmed.
                    .TestOnlyEmail = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_EMAIL_RECEIVER", ReturnTypes.TextField1, False, False).Trim
                End If
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        ' Reached only after an exception. Fields set before the failure stay on the object, but
        ' the caller is told cloud e-mail is not ready.
        Return False
    End Function

    ''' <summary>
    ''' Reads the CLOUD_EMAIL default under EMAIL_TEMPLATE and reports True only when it equals the
    ''' connection's Yes value. Any other value, an empty value or an error gives False.
    ''' </summary>
    Public Shared Function Cloud_Email(ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "EMAIL_TEMPLATE")
            Dim strCloud_Email As String = ""

            strCloud_Email = typDefaultValueVar.GetValue_DefaultValue("CLOUD_EMAIL")

            ' The comparison is with whatever clsYesNoVar.Yes returns for this connection, not
            ' with a fixed literal.
            If strCloud_Email = clsYesNoVar.Yes(typConnection) Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        ' Reached both when the setting is not Yes and after a logged exception, so callers cannot
        ' tell the two cases apart.
        Return False

    End Function

    ''' <summary>
    ''' Builds debtor-invoice options from the general FMS_DebtorInvoice template
    ''' (cls_EmailTemplate), whose placeholders use the %NAME% form. The template is treated as
    ''' found when its Name is not empty.
    ''' </summary>
    Public Shared Function GetInvoicePrintingOption(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        ' Fallback result, used when no template is found or an error occurs. If cloud e-mail is
        ' on, it is pointed at typPrintingOption itself, so an error part-way through returns the
        ' partly filled object rather than a blank one.
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim typTemplate As cls_EmailTemplate
            ' Both the template and the invoice header are loaded before any check. A failure in
            ' either lookup goes straight to the Catch block.
            typTemplate = clsEmailTemplate.GetTemplate(EnumEmailAndExportType.FMS_DebtorInvoice, typConnection)
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            ' A False result leaves typReturn as a blank PrintingOptions. typPrintingOption is
            ' still filled below and returned if the template exists.
            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            ' An empty Name means no template was set up. The method then returns typReturn, which
            ' carries only cloud settings if any.
            If typTemplate.Name <> "" Then

                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        ' The subject is built first because the body's %EmailSubject% placeholder
                        ' is filled with the finished subject further down.
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "%CUSTOMERNAME%", typInvoice.CustName, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "%InvoiceNo%", typInvoice.InvoiceNo, typConnection)
                        ' The receiver is the debtor's address of the e-mail type the template
                        ' names. This method has no fallback to a default address.
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, typInvoice.CustID, typTemplate.ReceiverEmailTypeID, typConnection)
                        .Receiver = typEmail.EmailAddress
                        .Body = typTemplate.Body
                        ' Every body replacement ignores case, so %contactname% or %CONTACTNAME%
                        ' in the template is also filled, here with the e-mail record's
                        ' Description.
                        .Body = ReplaceInternalVariable(.Body, "%ContactName%", typEmail.Description, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%CUSTOMERNAME%", typInvoice.CustName, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%InvoiceNo%", typInvoice.InvoiceNo, typConnection)
                        ' Running this after the subject lines means the body gets the fully
                        ' substituted subject, for example "Invoice 1001" rather than "Invoice
                        ' %InvoiceNo%".
                        .Body = ReplaceInternalVariable(.Body, "%EmailSubject%", .Subject, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%SenderEmail%", typTemplate.Sender, typConnection)
                        ' The template's own flag replaces the True set by
                        ' SetCloudEmailPrintingOptions.
                        .ShowSaveAsDialogBeforeMailing = typTemplate.ShowSaveAsDialog
                    End With

                    With .ExportOptions
                        ' The filename pattern uses %CustomerName% in mixed case. vbTextCompare
                        ' lets it match however the template writes it.
                        .Filename = Replace(typTemplate.ExportFileInfo.Filename, "%CustomerName%", typInvoice.CustName, , , vbTextCompare)
                        .Filename = Replace(.Filename, "%InvoiceNo%", typInvoice.InvoiceNo, , , vbTextCompare)
                        ' GetValidFilename runs after all substitutions, so characters taken from
                        ' customer names or invoice numbers are covered too.
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.ExportFileInfo.Path
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                End With

                ' A found template always returns the filled object, whether or not cloud e-mail
                ' is on.
                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds creditor-invoice options from a cls_EmailDocumentTemplate, which uses
    ''' &lt;&lt;NAME&gt;&gt; placeholders. The template counts as found when its ID is 1 or more.
    ''' </summary>
    Public Shared Function GetCreditorInvoicePrintingOption(ByVal lCreditorInvoiceID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typInvoice As cls_FMS_CreditorInvoice
            Dim typTemplate As cls_EmailDocumentTemplate
            ' The template lookup takes the invoice ID, so the template can depend on the invoice.
            ' The invoice load also brings in the creditor record used below through _Creditor.
            typTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.FMS_CreditorInvoice, lCreditorInvoiceID, typConnection, True, 0)
            typInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(lCreditorInvoiceID, typConnection, True, False)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then

                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        ' <<CUSTOMERNAME>> is filled with the creditor's name, since this document
                        ' goes to a creditor.
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<CUSTOMERNAME>>", typInvoice._Creditor.Name, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                        ' The receiver is the creditor's address of the template's receiver e-mail
                        ' type. There is no default-address fallback here.
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Creditor, typInvoice.CreditorID, typTemplate.ReceiverEmailTypeID, typConnection)
                        .Receiver = typEmail.EmailAddress
                        ' The body comes from the template's text content. Its tokens are
                        ' mixed-case, for example <<InvoiceNo>>, but the case-insensitive replace
                        ' also matches <<INVOICENO>>.
                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "<<ContactName>>", typEmail.Description, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<CUSTOMERNAME>>", typInvoice._Creditor.Name, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<InvoiceNo>>", typInvoice.InvoiceNo, typConnection)
                        ' This runs after the subject is final, so the body gets the substituted
                        ' subject text.
                        .Body = ReplaceInternalVariable(.Body, "<<EmailSubject>>", .Subject, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "<<SenderEmail>>", typTemplate.Sender, typConnection)
                        .ShowSaveAsDialogBeforeMailing = typTemplate.ShowSaveAsDialog
                    End With
                    With .ExportOptions
                        ' The invoice number is replaced ignoring case. The creditor Code on the
                        ' next line uses Replace with no compare argument, so it follows the
                        ' module's compare setting.
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice._Creditor.Code)
                        ' The name is made valid after both substitutions, then paired with the
                        ' template's default path.
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With
                End With
                Return typPrintingOption
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds creditor-payment options from the general FMS_CreditorPayment template. Subject, body
    ''' and filename all go through InterpolateStringForCreditorPayment, so every part shares the
    ''' same token set.
    ''' </summary>
    Public Shared Function GetCreditorPaymentPrintingOption(ByVal lCreditorPaymentID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try
            Dim typCreditorPayment As cls_FMS_CreditorPaymentsHeader = New cls_FMS_CreditorPaymentsHeader
            Dim typTemplate As cls_EmailTemplate
            Dim typPrintingOption As New PrintingOptions
            Dim typCreditor As New cls_Creditor

            typTemplate = clsEmailTemplate.GetTemplate(EnumEmailAndExportType.FMS_CreditorPayment, typConnection)
            ' The payment header is loaded first because its CreditorID is needed to fetch the
            ' creditor, whose name, code and postal address fill the tokens.
            typCreditorPayment = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(lCreditorPaymentID, typConnection)
            typCreditor = clsCreditor.GetCreditor(typCreditorPayment.CreditorID, typConnection, True)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption

            ' As with the other cls_EmailTemplate getters, an empty Name means no template exists
            ' and the fallback is returned.
            If typTemplate.Name <> "" Then

                ' The lookup returns a list of the creditor's addresses, either of the template's
                ' type or the default. Only the first entry's address is used.
                Dim colEmail As List(Of cls_Email) = clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.Creditor, typCreditor.ID, typTemplate.ReceiverEmailTypeID, typConnection)
                Dim strReceiverEmail As String = ""
                ' With an empty list the receiver stays "", and the user has to supply one.
                If colEmail.Count > 0 Then strReceiverEmail = clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.Creditor, typCreditor.ID, typTemplate.ReceiverEmailTypeID, typConnection)(0).EmailAddress

                With typPrintingOption
                    With .Email
                        .Receiver = strReceiverEmail
                        .IsHtmlMail = True
                        ' Subject and body are interpolated separately from the same payment and
                        ' creditor. No subject is placed into the body here.
                        .Subject = InterpolateStringForCreditorPayment(typCreditorPayment, typCreditor, typTemplate.Subject, typConnection)
                        .Body = InterpolateStringForCreditorPayment(typCreditorPayment, typCreditor, typTemplate.Body, typConnection)
                        ' False here overrides the True set for cloud e-mail.
                        .ShowSaveAsDialogBeforeMailing = False
                    End With
                    With .ExportOptions
                        ' The filename uses the same tokens, so for example <<PaymentNo>>_<<Code>>
                        ' becomes the payment number and the creditor code joined by an
                        ' underscore, before GetValidFilename cleans it.
                        .Filename = InterpolateStringForCreditorPayment(typCreditorPayment, typCreditor, typTemplate.ExportFileInfo.Filename, typConnection)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.ExportFileInfo.Path
                        .ShowSaveAsDialogBeforeExport = True
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Fills the creditor-payment tokens &lt;&lt;PaymentNo&gt;&gt;, &lt;&lt;Name&gt;&gt;,
    ''' &lt;&lt;Code&gt;&gt;, &lt;&lt;Address&gt;&gt;, &lt;&lt;Suburb&gt;&gt; and
    ''' &lt;&lt;State&gt;&gt;. It uses String.Replace, which matches case exactly, so a token
    ''' written as &lt;&lt;NAME&gt;&gt; is left as it is.
    ''' </summary>
    Private Shared Function InterpolateStringForCreditorPayment(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, ByVal typCreditor As cls_Creditor, ByVal strToInterpolate As String, ByVal typConnection As IConnectionVars) As String
        ' The result starts empty, so on any error, including a Nothing template string or a
        ' missing postal address, the method returns "" rather than the source text.
        Dim strReturn As String = ""
        Try
            ' Each call works on the output of the one before, so a value that itself contains a
            ' later token, such as a name containing "<<Code>>", would be replaced again.
            strReturn = strToInterpolate.Replace("<<PaymentNo>>", typCreditorPayment.PaymentNo)
            strReturn = strReturn.Replace("<<Name>>", typCreditor.Name)
            strReturn = strReturn.Replace("<<Code>>", typCreditor.Code)
            strReturn = strReturn.Replace("<<Address>>", typCreditor.PostalAddress.Address)
            strReturn = strReturn.Replace("<<Suburb>>", typCreditor.PostalAddress.Suburb)
            ' The state token takes the postal address's state code, not a full state name.
            strReturn = strReturn.Replace("<<State>>", typCreditor.PostalAddress._StateCode)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Builds debtor-invoice options from the debtor-specific FMS_DebtorInvoice document template.
    ''' It also fills BCC and CC and the EmailSend fields that name the template and the document.
    ''' </summary>
    Public Shared Function GetDebtorInvoicePrintingOption(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            Dim typTemplate As cls_EmailDocumentTemplate
            ' The invoice is loaded first because the template lookup below is keyed on the loaded
            ' invoice's ID.
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            typTemplate = New cls_EmailDocumentTemplate
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(typInvoice.ID, EnumEmailAndExportType.FMS_DebtorInvoice, typConnection, 0)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                        ' This Replace has no compare argument, so matching <<CUSTOMERNO>> with
                        ' the customer code follows the module's compare setting, while
                        ' <<INVOICENO>> on the line above ignores case.
                        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, typInvoice.CustID, typTemplate.ReceiverEmailTypeID, typConnection)
                        ' If the debtor has no address of the template's type, the debtor's
                        ' default address is used. The receiver is empty only when both are
                        ' missing.
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, typInvoice.CustID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        ' %EmailTypeName% is filled with the Description of whichever e-mail
                        ' record was picked, the typed one or the default.
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        ' BCC and CC are copied unchanged from the template and are not
                        ' interpolated.
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    ' The export block must run first. DocumentName copies the finished,
                    ' already-validated export filename, so reordering the blocks would leave it
                    ' empty or stale.
                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        ' ReplyTo comes from the template, so replies can go to an address other
                        ' than the sender.
                        .ReplyTo = typTemplate.ReplyTo
                    End With

                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Builds the same options as GetDebtorInvoicePrintingOption, but from the
    ''' FMS_DebtorServiceInvoice template. It also sends the export to the TMP folder instead of the
    ''' template's path.
    ''' </summary>
    Public Shared Function GetDebtorServiceInvoicePrintingOption(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            Dim typTemplate As cls_EmailDocumentTemplate
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            typTemplate = New cls_EmailDocumentTemplate
            ' Only the template kind differs from the plain debtor invoice. The lookup is still
            ' keyed on the loaded invoice's ID.
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(typInvoice.ID, EnumEmailAndExportType.FMS_DebtorServiceInvoice, typConnection, 0)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection)
                        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, typInvoice.CustID, typTemplate.ReceiverEmailTypeID, typConnection)
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, typInvoice.CustID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        ' GetValidFilename runs when only the invoice number has been substituted.
                        ' The customer code is inserted afterwards and goes into the name
                        ' unchanged.
                        .Filename = clsCommonFunctions.GetValidFilename(ReplaceInternalVariable(typTemplate.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo, typConnection), typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        ' The folder comes from the TMP environment variable. If that variable is
                        ' not set, GetEnvironmentVariable returns Nothing and FilePath is left
                        ' empty.
                        .FilePath = System.Environment.GetEnvironmentVariable("TMP")
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        ' DocumentName copies the filename as it stands after the customer-code
                        ' step, so it matches the export name exactly.
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds debtor credit-note options. The record comes from the invoice header table, and its
    ''' InvoiceNo fills the &lt;&lt;CREDITNOTENO&gt;&gt; token.
    ''' </summary>
    Public Shared Function GetDebtorCreditNotesPrintingOption(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            Dim typTemplate As cls_EmailDocumentTemplate

            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            typTemplate = New cls_EmailDocumentTemplate
            ' The credit-note template has its own lookup, keyed only on the invoice ID, with no
            ' template-kind argument.
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor_CreditNotes(typInvoice.ID, typConnection)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        ' <<CREDITNOTENO>> takes the header's InvoiceNo, because credit notes are
                        ' stored as invoice headers here.
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, typInvoice.CustID, typTemplate.ReceiverEmailTypeID, typConnection)
                        ' The same fallback as invoices: the debtor's default address is used when
                        ' no address of the template's type exists.
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, typInvoice.CustID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        ' The filename follows the subject: the credit-note number is replaced
                        ' ignoring case, the customer code uses the module's compare setting, and
                        ' the result is validated last.
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        ' DocumentName is read after the export block, so it holds the validated
                        ' filename.
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        ' Reached when there is no template or after an error. The result is blank, or holds cloud
        ' settings when cloud e-mail is on.
        Return typReturn

    End Function

    ''' <summary>
    ''' Builds service credit-note options. It calls the same GetEmailTemplate_Debtor_CreditNotes
    ''' lookup and the same steps as GetDebtorCreditNotesPrintingOption, so for one invoice ID both
    ''' return matching settings.
    ''' </summary>
    Public Shared Function GetDebtorServiceCreditNotesPrintingOption(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typInvoice As New cls_FMS_InvoiceHeader
            Dim typTemplate As cls_EmailDocumentTemplate

            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            typTemplate = New cls_EmailDocumentTemplate
            ' No service-specific template kind is passed. The lookup is the same one the plain
            ' credit-note method uses.
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor_CreditNotes(typInvoice.ID, typConnection)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        ' The subject is filled the same way as for plain credit notes: the number
                        ' ignoring case, then the customer code.
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, typInvoice.CustID, typTemplate.ReceiverEmailTypeID, typConnection)
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, typInvoice.CustID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<CREDITNOTENO>>", typInvoice.InvoiceNo, typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typInvoice.CustCode)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        ' As elsewhere, this depends on the export block above having set the
                        ' filename.
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Builds statement options from the general FMS_DebtorStatement template. The caller passes
    ''' the debtor's ID, number and name and the GL period instead of the method loading a record.
    ''' </summary>
    Public Shared Function GetStatementPrintingOption(ByVal lDebtorID As Long, ByVal sDebtorNo As String, ByVal sDebtorName As String, ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typTemplate As cls_EmailTemplate
            ' Only the template is loaded here. All debtor details come from the arguments, so
            ' they must match lDebtorID.
            typTemplate = clsEmailTemplate.GetTemplate(EnumEmailAndExportType.FMS_DebtorStatement, typConnection)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.Name <> "" Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        ' Three subject tokens are filled in turn: the customer name, the customer
                        ' number and the statement month, which uses the period's short name.
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "%CUSTOMERNAME%", sDebtorName, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "%CUSTOMERNo%", sDebtorNo, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "%StatementMonth%", typGLPeriod.PeriodShortName, typConnection)
                        ' The receiver is the debtor's address of the template's e-mail type.
                        ' There is no default fallback in this method.
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, lDebtorID, typTemplate.ReceiverEmailTypeID, typConnection)
                        .Receiver = typEmail.EmailAddress
                        .Body = typTemplate.Body
                        .Body = ReplaceInternalVariable(.Body, "%ContactName%", typEmail.Description, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%CUSTOMERNAME%", sDebtorName, typConnection)
                        ' The body is filled after the subject, so %EmailSubject% receives the
                        ' finished subject.
                        .Body = ReplaceInternalVariable(.Body, "%EmailSubject%", .Subject, typConnection)
                        .Body = ReplaceInternalVariable(.Body, "%SenderEmail%", typTemplate.Sender, typConnection)
                        ' In the body, %StatementMonth% takes the full PeriodName, while the
                        ' subject used PeriodShortName for the same token.
                        .Body = ReplaceInternalVariable(.Body, "%StatementMonth%", typGLPeriod.PeriodName, typConnection)
                        .ShowSaveAsDialogBeforeMailing = typTemplate.ShowSaveAsDialog
                    End With

                    With .ExportOptions
                        .Filename = Replace(typTemplate.ExportFileInfo.Filename, "%CustomerName%", sDebtorName, , , vbTextCompare)
                        ' The filename can carry both %GLPeriod% (the period code) and
                        ' %StatementMonth% (the full period name). All three replacements ignore
                        ' case.
                        .Filename = Replace(.Filename, "%GLPeriod%", typGLPeriod.GLPeriod, , , vbTextCompare)
                        .Filename = ReplaceInternalVariable(.Filename, "%StatementMonth%", typGLPeriod.PeriodName, typConnection)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.ExportFileInfo.Path
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        ' For this older template type the template name comes from Name, the same
                        ' field used to test whether the template exists.
                        .EmailTemplateName = typTemplate.Name
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn

    End Function

    ''' <summary>
    ''' Builds statement options from the debtor-specific statement document template. Its
    ''' &lt;&lt;NAME&gt;&gt; tokens are filled from the arguments and the GL period.
    ''' </summary>
    Public Shared Function GetDebtorStatementPrintingOption(ByVal lDebtorID As Long, ByVal sDebtorNo As String, ByVal sDebtorName As String, ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As IConnectionVars) As PrintingOptions
        Dim typReturn As New PrintingOptions
        Try

            Dim typPrintingOption As New PrintingOptions
            Dim typTemplate As cls_EmailDocumentTemplate
            ' The template lookup is keyed on the debtor ID, with no template-kind argument.
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor_Statement(lDebtorID, typConnection)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<CUSTOMERNO>>", sDebtorNo, typConnection)
                        ' <<STATEMENTMONTH>> in the subject takes the period's short name. The
                        ' filename below fills the same token with the GL period code instead.
                        .Subject = ReplaceInternalVariable(.Subject, "<<STATEMENTMONTH>>", typGLPeriod.PeriodShortName, typConnection)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, lDebtorID, typTemplate.ReceiverEmailTypeID, typConnection)
                        ' If the debtor has no address of the template's type, the default address
                        ' is used.
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, lDebtorID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        ' This Replace has no compare argument, so %EmailTypeName% matches
                        ' according to the module's compare setting. The %StatementMonth% line
                        ' after it ignores case.
                        .Body = Replace(.Body, "%EmailTypeName%", typEmail.Description)
                        .Body = ReplaceInternalVariable(.Body, "%StatementMonth%", typGLPeriod.PeriodName, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With


                    With .ExportOptions
                        ' Both filename tokens are replaced ignoring case. The substituted name is
                        ' used directly as the export filename and as DocumentName below.
                        .Filename = Replace(typTemplate.Filename, "<<CUSTOMERNO>>", sDebtorNo, , , vbTextCompare)
                        .Filename = Replace(.Filename, "<<STATEMENTMONTH>>", typGLPeriod.GLPeriod, , , vbTextCompare)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True

                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With

                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn

    End Function

    ''' <summary>
    ''' Builds cash-receipt options. It loads the receipt, then the debtor named on it, and takes
    ''' the debtor number from that record for the &lt;&lt;CUSTOMERNO&gt;&gt; token.
    ''' </summary>
    Public Shared Function GetDebtorCashReceiptPrintingOption(ByVal lCashReceiptID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Print_Preview.PrintingOptions
        Dim typReturn As New Print_Preview.PrintingOptions
        Try

            Dim typPrintingOption As New Print_Preview.PrintingOptions
            Dim typReceipt As New cls_FMS_CashReceiptsHeader
            Dim typDebtor As cls_Debtor
            Dim typTemplate As cls_EmailDocumentTemplate

            typReceipt = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptID, typConnection)
            ' The debtor is needed only for DebtorNo. The receipt header provides CustomerID but
            ' not the number used in the subject and filename.
            typDebtor = clsDebtor.GetDebtor(typReceipt.CustomerID, typConnection, False, False)
            typTemplate = New cls_EmailDocumentTemplate
            ' The template is found by the receipt's customer ID, with the FMS_DebtorStatement
            ' kind, so it is a debtor-level template rather than one tied to the receipt.
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(typReceipt.CustomerID, EnumEmailAndExportType.FMS_DebtorStatement, typConnection, 0)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<RECEIPTNO>>", typReceipt.ReceiptNo, typConnection)
                        ' <<RECEIPTNO>> is replaced ignoring case, while <<CUSTOMERNO>> follows
                        ' the module's compare setting.
                        .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
                        Dim typEmail As cls_Email = clsEmail.GetEmail(ReferenceType.Debtor, typReceipt.CustomerID, typTemplate.ReceiverEmailTypeID, typConnection)
                        ' Missing typed addresses fall back to the debtor's default address, as
                        ' with invoices.
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Debtor, typReceipt.CustomerID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<RECEIPTNO>>", typReceipt.ReceiptNo, typConnection)
                        .Filename = Replace(.Filename, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
                        ' The name is validated after both substitutions, then DocumentName below
                        ' copies it.
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn

    End Function

    ''' <summary>
    ''' Builds purchase-order options. A caller that already holds the order can pass it in to skip
    ''' loading it again. The receiver is picked through a three-step fallback, from the most
    ''' specific contact to the creditor's default address.
    ''' </summary>
    Public Shared Function GetPurchaseOrderPrintingOption(ByVal lPurchaseOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typPurchaseOrder As LANTAVIA.Entities.cls_PurchaseOrder = Nothing) As Print_Preview.PrintingOptions
        Dim typReturn As New Print_Preview.PrintingOptions
        Try

            Dim typPrintingOption As New Print_Preview.PrintingOptions
            Dim typTemplate As cls_EmailDocumentTemplate
            ' A fresh cls_Email is the starting point, so if the first lookup below is skipped,
            ' its empty address lets the creditor lookups run. In Visual Basic, Nothing = "" is
            ' also True for strings.
            Dim typEmail As New cls_Email
            ' The order is loaded only when none is passed in. A passed order should match
            ' lPurchaseOrderID, because the template lookup below still uses the ID.
            If typPurchaseOrder Is Nothing Then typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(lPurchaseOrderID, typConnection, True)

            typTemplate = New cls_EmailDocumentTemplate
            ' The template is found through the debtor-template lookup, keyed on the
            ' purchase-order ID, with the FMS_Creditor_PurchaseOrder kind.
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lPurchaseOrderID, EnumEmailAndExportType.FMS_Creditor_PurchaseOrder, typConnection, 0)

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<ORDERNO>>", typPurchaseOrder.OrderNo, typConnection)
                        ' The supplier's sender/receiver contact is tried only when the order
                        ' names one (ID greater than 0), using the template's receiver e-mail
                        ' type.
                        If typPurchaseOrder.SupplierSenderReceiverID > 0 Then typEmail = clsEmail.GetEmail(ReferenceType.SupplierSenderReceiver, typPurchaseOrder.SupplierSenderReceiverID, typTemplate.ReceiverEmailTypeID, typConnection)
                        ' Next comes the supplier creditor's address of the same type, then the
                        ' creditor's default address. For example, a contact with no address of
                        ' that type falls through to the creditor's typed address.
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetEmail(ReferenceType.Creditor, typPurchaseOrder.SupplierID, typTemplate.ReceiverEmailTypeID, typConnection)
                        If typEmail.EmailAddress = "" Then typEmail = clsEmail.GetDefaultEmail(ReferenceType.Creditor, typPurchaseOrder.SupplierID, typConnection)
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        ' %EmailTypeName% takes the Description of whichever record supplied the
                        ' address.
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        ' Only <<ORDERNO>> is substituted in the filename before it is validated.
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<ORDERNO>>", typPurchaseOrder.OrderNo, typConnection)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds sales-quote options. The quote can be passed in to skip the load, and the receiver is
    ''' the prospect when one is set, otherwise the customer.
    ''' </summary>
    Public Shared Function GetSalesOrderQuotePrintingOption(ByVal lSalesOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typSalesOrderQuote As LANTAVIA.Entities.cls_SalesOrder = Nothing) As Print_Preview.PrintingOptions
        Dim typReturn As New Print_Preview.PrintingOptions
        Try

            Dim typPrintingOption As New Print_Preview.PrintingOptions
            Dim typTemplate As cls_EmailDocumentTemplate
            Dim typEmail As New cls_Email
            ' The quote loader is called with True. A passed-in quote is used as it is, while the
            ' template is still found by lSalesOrderID.
            If typSalesOrderQuote Is Nothing Then typSalesOrderQuote = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection, True)

            typTemplate = New cls_EmailDocumentTemplate
            typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lSalesOrderID, 26, typConnection, 0) 'Quote=26

            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        ' <<QUOTENO>> takes the quote's OrderNo, in both the subject and the
                        ' filename.
                        .Subject = ReplaceInternalVariable(typTemplate.Subject, "<<QUOTENO>>", typSalesOrderQuote.OrderNo, typConnection)
                        ' typEmail was just created above, so this test decides whether the
                        ' prospect or customer lookup runs.
                        If typEmail.EmailAddress = "" Then
                            ' A ProspectID above 0 sends the quote to the prospect's address of
                            ' the template's type. Otherwise it goes to the customer's. There is
                            ' no default-address fallback.
                            If typSalesOrderQuote.ProspectID > 0 Then
                                typEmail = clsEmail.GetEmail(ReferenceType.Prospect, typSalesOrderQuote.ProspectID, typTemplate.ReceiverEmailTypeID, typConnection)
                            Else
                                typEmail = clsEmail.GetEmail(ReferenceType.Debtor, typSalesOrderQuote.CustomerID, typTemplate.ReceiverEmailTypeID, typConnection)
                            End If

                        End If
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        ' The filename is substituted and validated, then DocumentName below
                        ' copies it.
                        .Filename = ReplaceInternalVariable(typTemplate.Filename, "<<QUOTENO>>", typSalesOrderQuote.OrderNo, typConnection)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds pro-forma invoice options for either a quote or a sales order, as chosen by bIsQuote.
    ''' The choice affects the loader, the document number, the template kind and who may receive
    ''' the e-mail.
    ''' </summary>
    Public Shared Function GetProFormaInvoicePrintingOption(ByVal lSalesOrderID As Long, ByVal bIsQuote As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal typSalesOrder As LANTAVIA.Entities.cls_SalesOrder = Nothing) As Print_Preview.PrintingOptions
        Dim typReturn As New Print_Preview.PrintingOptions
        Try

            Dim typPrintingOption As New Print_Preview.PrintingOptions
            Dim typTemplate As cls_EmailDocumentTemplate
            Dim typEmail As New cls_Email
            Dim strOrderNo As String = ""
            ' strOrderNo is filled after the load step, so a passed-in typSalesOrder also fills
            ' <<DOCUMENTNO>> in both the subject and the filename.
            If typSalesOrder Is Nothing Then
                ' Quotes and orders are loaded by different loaders. The quote loader is passed
                ' True and the order loader False.
                If bIsQuote Then
                    typSalesOrder = clsSalesOrder_Quote.GetSalesOrder(lSalesOrderID, typConnection, True)
                    strOrderNo = typSalesOrder.OrderNo
                Else
                    typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
                    ' An order's document number joins the order and back-order numbers. For
                    ' example, OrderNo "5001" with BackOrderNo "2" gives "5001-2".
                    strOrderNo = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo
                End If
            End If
            If bIsQuote Then strOrderNo = typSalesOrder.OrderNo Else strOrderNo = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo

            typTemplate = New cls_EmailDocumentTemplate
            ' The template kind is 27 when bIsQuote is set and 28 otherwise. Both are looked up by
            ' lSalesOrderID.
            If bIsQuote Then
                typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lSalesOrderID, 27, typConnection, 0)
            Else
                typTemplate = clsEmailDocumentTemplate.GetEmailTemplate_Debtor(lSalesOrderID, 28, typConnection, 0)
            End If


            If SetCloudEmailPrintingOptions(typPrintingOption, typConnection) Then typReturn = typPrintingOption
            If typTemplate.ID >= 1 Then
                With typPrintingOption
                    With .Email
                        .IsHtmlMail = True
                        .Subject = typTemplate.Subject
                        ' <<INVOICENO>> always takes the plain OrderNo, while <<DOCUMENTNO>> on
                        ' the next line takes strOrderNo. For order 5001, back order 2, they
                        ' become "5001" and "5001-2".
                        .Subject = ReplaceInternalVariable(.Subject, "<<INVOICENO>>", typSalesOrder.OrderNo, typConnection)
                        .Subject = ReplaceInternalVariable(.Subject, "<<DOCUMENTNO>>", strOrderNo, typConnection)
                        If typEmail.EmailAddress = "" Then
                            ' A prospect receives the e-mail only for a quote with ProspectID
                            ' above 0. Sales orders always go to the customer. And evaluates both
                            ' conditions, so ProspectID is read even when bIsQuote is False.
                            If typSalesOrder.ProspectID > 0 And bIsQuote Then
                                typEmail = clsEmail.GetEmail(ReferenceType.Prospect, typSalesOrder.ProspectID, typTemplate.ReceiverEmailTypeID, typConnection)
                            Else
                                typEmail = clsEmail.GetEmail(ReferenceType.Debtor, typSalesOrder.CustomerID, typTemplate.ReceiverEmailTypeID, typConnection)
                            End If
                        End If
                        .Receiver = typEmail.EmailAddress

                        .Body = typTemplate._TemplateContent_TXT.ToString
                        .Body = ReplaceInternalVariable(.Body, "%EmailTypeName%", typEmail.Description, typConnection)
                        .BCC = typTemplate.BCCEmail
                        .CC = typTemplate.CCEmail
                        .ShowSaveAsDialogBeforeMailing = False
                    End With

                    With .ExportOptions
                        ' The filename uses the same two tokens as the subject, in the same order,
                        ' and is validated after both are filled.
                        .Filename = typTemplate.Filename
                        .Filename = ReplaceInternalVariable(.Filename, "<<INVOICENO>>", typSalesOrder.OrderNo, typConnection)
                        .Filename = ReplaceInternalVariable(.Filename, "<<DOCUMENTNO>>", strOrderNo, typConnection)
                        .Filename = clsCommonFunctions.GetValidFilename(.Filename, typConnection)
                        .FilePath = typTemplate.DefaultPath
                        .ShowSaveAsDialogBeforeExport = True
                    End With

                    With .EmailSend
                        .EmailTemplateName = typTemplate.TemplateName
                        ' DocumentName takes the validated filename set in the export block just
                        ' above.
                        .DocumentName = typPrintingOption.ExportOptions.Filename
                        .ReplyTo = typTemplate.ReplyTo
                    End With
                End With

                Return typPrintingOption
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        ' Reached when no template matched kind 27 or 28, or after an error. It is blank unless
        ' cloud e-mail set it up.
        Return typReturn
    End Function

End Class
