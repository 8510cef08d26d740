Imports System.Net.Http
Imports System.Drawing.Printing
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.IO
Imports Print_Preview
Imports Newtonsoft.Json
Imports PdfSharp.Pdf

Public Class clsTMS_ThirdPartyInvoice

    ''' <summary>
    ''' One shared helper is used by every call in the process.
    ''' </summary>
    Shared gcmlAPIHelper As New CommonLibrary.APIHelper() ''API helper component

    ''' <summary>
    ''' Displays a printer selection dialog and then performs printing of the third party invoice
    ''' using the settings specified in the printer selection dialog. Returns true if successful
    ''' </summary>
    ''' <param name="lConsignmentID">Reference to the consignment whose third party invoice is to be printed</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created Date: 09 June 2016
    ''' </remarks>
    Public Shared Function PrintInvoice(ByVal lConsignmentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        PrintInvoice = False

        Try

            Dim sDirectoryPath As String = ""
            Dim pntSettings As New Printing.PrinterSettings
            Dim pPrintPreview As New PrintPreview(False)
            sDirectoryPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ThirdPartyInvoiceDocument, typConnection)

            If pPrintPreview.ShowPrintDialog(pntSettings) = Windows.Forms.DialogResult.OK Then
                ' If the dialog is cancelled, the function returns False.
                PrintInvoice = PrintInvoice(lConsignmentID, sDirectoryPath, pntSettings, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Performs printing of the third party invoice using the settings specified by the PrinterSettings 
    ''' parameter. Returns true if successful
    ''' </summary>
    ''' <param name="lConsignmentID">Reference to the consignment whose third party invoice is to be printed</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created Date: 09 June 2016
    ''' </remarks>
    Public Shared Function PrintInvoice(ByVal lConsignmentID As Long, ByVal pstSettings As Printing.PrinterSettings, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        PrintInvoice = False

        Try

            Dim sDirectoryPath As String = ""
            sDirectoryPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ThirdPartyInvoiceDocument, typConnection)
            PrintInvoice = PrintInvoice(lConsignmentID, sDirectoryPath, pstSettings, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Performs printing of the third party invoice using the settings specified by the PrinterSettings 
    ''' parameter. Returns true if successful
    ''' </summary>
    ''' <param name="lConsignmentID">Reference to the consignment whose third party invoice is to be printed</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created Date: 09 June 2016
    ''' </remarks>
    Public Shared Function PrintInvoice(ByVal lConsignmentID As Long, ByVal sConInvDocDirectory As String, _
                                    ByVal pstSettings As Printing.PrinterSettings, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        PrintInvoice = False

        Try

            If Trim(sConInvDocDirectory) = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsTMS_ThirdPartyInvoice_1", Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Exit Function
            End If

            ' A trailing separator is needed because the folder and file names are concatenated
            ' directly, as in "\\srv\Inv\" & "2016\" & "a.pdf".
            If sConInvDocDirectory.EndsWith("\") = False Then
                sConInvDocDirectory = sConInvDocDirectory & "\"
            End If


            '''Obtain the invoice document information
            Dim conInvDoc As cls_ConsignmentInvoiceDocument
            conInvDoc = clsConsignmentInvoiceDocument.GetConsignmentInvoiceDocument(" WHERE ConsignmentID = " & lConsignmentID, typConnection)

            ' A consignment with no invoice document counts as success, so True is returned and
            ' nothing is printed.
            If conInvDoc.ID < 1 OrElse Trim(conInvDoc.Filename) = "" Then
                PrintInvoice = True
                Exit Function
            End If


            ''Define current year folder
            If conInvDoc.FolderName.EndsWith("\") = False Then conInvDoc.FolderName &= "\"
            Dim sFilePathandName As String = sConInvDocDirectory & conInvDoc.FolderName & conInvDoc.Filename

            ''' Now get the invoice file
            Dim sLocalFilePathAndName As String = ""
            sLocalFilePathAndName = GetRemoteFile(sFilePathandName, typConnection)
            ' A failed download returns False with no message from this method.
            If sLocalFilePathAndName.Trim = "" Then
                Exit Function
            End If

            ''' Now print the invoice file
            clsFilePrinting.PrintFile(sLocalFilePathAndName, pstSettings, typConnection)

            ''' And finally, remove the already printed document
            RemoveTemporaryFile(sLocalFilePathAndName, typConnection)

            PrintInvoice = True
            conInvDoc = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Retrieves the specified remote file, saves it to the local temporary folder and returns its local path and name
    ''' </summary>
    ''' <param name="sRemoteFilePathAndName">The full path and name of the remote file</param>
    ''' <returns>The full path and name of the local copy, or an empty string on failure</returns>
    ''' <remarks></remarks>
    Private Shared Function GetRemoteFile(ByVal sRemoteFilePathAndName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetRemoteFile = ""

        Try

            Dim sLocalFilePathAndName As String = ""
            ' If TMP is unset, this is Nothing and the next line throws. The catch then returns an
            ' empty string.
            sLocalFilePathAndName = Environment.GetEnvironmentVariable("TMP")
            If sLocalFilePathAndName.EndsWith("\") = False Then sLocalFilePathAndName &= "\"

            ''' Retrieve the file. Convert the returned JSon response into the cls_FileStructure object
            Dim sURL As String = String.Format("http://{0}:{1}/api/DocumentStorage/GetFile", sysInfo.ServerIP, sysInfo.ServerPortNo)
            Dim thpResponse As HttpResponseMessage = gcmlAPIHelper.GetFile(sURL, sRemoteFilePathAndName)
            Dim fsFile As cls_FileStructure = Nothing
            If (thpResponse.IsSuccessStatusCode) Then
                ' .Result blocks the calling thread until the whole response body has been read.
                fsFile = JsonConvert.DeserializeObject(Of cls_FileStructure)(thpResponse.Content.ReadAsStringAsync.Result)
            End If

            ''' Check that the file object is valid

            If fsFile Is Nothing Then Exit Function

            ' An empty name or empty content is treated as no file, and an empty string is
            ' returned.
            If fsFile.Filename.Length < 1 Then Exit Function
            If fsFile.FileContent.Length < 1 Then Exit Function

            ''' The local copy must stay inside the temporary folder
            Dim sTempFolder As String = Path.GetFullPath(sLocalFilePathAndName)
            ' GetFullPath resolves any ".." in the server-supplied name, so the result must still
            ' start with the temp folder. For example, TMP "C:\Temp\" with Filename "..\x.pdf"
            ' resolves to "C:\x.pdf" and is rejected. The trailing backslash kept on sTempFolder
            ' stops a sibling such as "C:\TempX\" from matching. The length test rejects a name
            ' that resolves to the folder itself.
            sLocalFilePathAndName = Path.GetFullPath(sLocalFilePathAndName & fsFile.Filename)
            If sLocalFilePathAndName.Length <= sTempFolder.Length OrElse _
               sLocalFilePathAndName.StartsWith(sTempFolder, StringComparison.OrdinalIgnoreCase) = False Then Exit Function

            ''' Save the file to disk locally, specifying that any files with the same name should be overriden with this one
            If clsFile.SaveToLocalDisk(fsFile, sLocalFilePathAndName, typConnection) = False Then Exit Function

            ''' Success so assign the full path and name of the file to the function return value
            GetRemoteFile = sLocalFilePathAndName

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    Private Shared Sub RemoveTemporaryFile(ByVal sFilePathAndName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            ' Delete errors are ignored, so a printed copy can stay in the temp folder.
            File.Delete(sFilePathAndName)
        Catch ex As Exception

        End Try

    End Sub

    Public Shared Function PrintConsignmentInvoiceDocuments(ByVal lConsignmentIDs As List(Of Long), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        PrintConsignmentInvoiceDocuments = False

        Try
            Dim conInvDoc As cls_ConsignmentInvoiceDocument
            Dim sTempOutputFile As String = ""
            Dim sConInvDocDirectory As String = ""
            '''First create a new PDF document to  add the selected pdf files
            Dim pPDFDocument As New PdfDocument

            sConInvDocDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ThirdPartyInvoiceDocument, typConnection)

            If Trim(sConInvDocDirectory) = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsTMS_ThirdPartyInvoice_1", Microsoft.VisualBasic.MsgBoxStyle.Critical)
                Exit Function
            End If

            If sConInvDocDirectory.EndsWith("\") = False Then
                sConInvDocDirectory = sConInvDocDirectory & "\"
            End If


            ''Loop through the consignments and get each document
            For Each lConsignmentID As Long In lConsignmentIDs
                conInvDoc = clsConsignmentInvoiceDocument.GetConsignmentInvoiceDocument(" WHERE ConsignmentID = " & lConsignmentID, typConnection)
                ' Consignments without an invoice document, or whose file cannot be fetched, are
                ' skipped without a message.
                If conInvDoc.ID >= 1 AndAlso Trim(conInvDoc.Filename) <> "" Then
                    ''Define current year folder
                    If conInvDoc.FolderName.EndsWith("\") = False Then conInvDoc.FolderName &= "\"
                    Dim sFilePathandName As String = sConInvDocDirectory & conInvDoc.FolderName & conInvDoc.Filename

                    ''' Now get the invoice file
                    Dim sLocalFilePathAndName As String = ""
                    sLocalFilePathAndName = GetRemoteFile(sFilePathandName, typConnection)
                    If sLocalFilePathAndName.Trim <> "" Then
                        ''Invoice should be available as a pdf file, attach it to the main container document
                        AddDocToPDF(sLocalFilePathAndName, pPDFDocument, typConnection)

                        ''' And finally, remove the already merged document
                        RemoveTemporaryFile(sLocalFilePathAndName, typConnection)
                    End If
                End If
            Next

            ''Finally  output and display the combined PDF file
            sTempOutputFile = Environment.GetEnvironmentVariable("TMP").TrimEnd(CChar("\")) & "\ThirdPartyInvoice.pdf"
            ' If no consignment yields a file, the document has no pages and PdfSharp refuses to
            ' save it. The error handler then reports it and the function returns False.
            pPDFDocument.Save(sTempOutputFile)
            ' UseShellExecute must be True on .NET 8 to open the PDF in its associated viewer,
            ' because the default there is False.
            System.Diagnostics.Process.Start(New ProcessStartInfo With {.FileName = sTempOutputFile, .UseShellExecute = True})

            ''Set return to true as result of successful processing
            PrintConsignmentInvoiceDocuments = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

    Private Shared Sub AddDocToPDF(ByVal sFilename As String, ByRef pdfDoc As PdfSharp.Pdf.PdfDocument, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim pdfToMerge As PdfDocument
            Dim strm As MemoryStream
            Dim bInvalidDoc As Boolean

            ''Load each PDF and then import all of its pages into the main document
            pdfToMerge = New PdfDocument
            Try
                ' Import mode is needed for the pages to be added to another PdfDocument.
                pdfToMerge = PdfSharp.Pdf.IO.PdfReader.Open(sFilename, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Catch innerEx As Exception
                ''Apply pdf conversion in case the current pdf is incompatible
                strm = ReturnCompatiblePdfFromInputStream(sFilename, typConnection)
                If strm IsNot Nothing Then
                    pdfToMerge = PdfSharp.Pdf.IO.PdfReader.Open(strm, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                Else
                    bInvalidDoc = True
                End If
            End Try
            If bInvalidDoc = False Then
                ' Pages are appended in file order after earlier documents, so the combined PDF
                ' follows the order of lConsignmentIDs.
                For pgCount As Integer = 0 To pdfToMerge.PageCount - 1
                    Dim pdfPage As PdfPage = pdfToMerge.Pages(pgCount)
                    pdfDoc.AddPage(pdfPage)
                Next
            End If

            If bInvalidDoc = True Then
                ' This is shown once per failing file, so several bad files produce several
                ' messages.
                MsgBox("One or more of the selected files is incompatible", MsgBoxStyle.ApplicationModal)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function ReturnCompatiblePdfFromInputStream(ByVal sFilename As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As MemoryStream
        Dim iTextReader As iTextSharp.text.pdf.PdfReader = Nothing
        Try
            ''Create the iTextSharp reader
            iTextReader = New iTextSharp.text.pdf.PdfReader(sFilename)

            ''Define memorystream to hold the converted PDF, the number of pages in the original PDF and the reference to the output
            ''document for each page
            Dim memStrm As New System.IO.MemoryStream
            Dim iTextNumPages As Integer = iTextReader.NumberOfPages
            ' The first page's size only opens the document. Each page sets its own size in the
            ' loop.
            Dim iTextSharpReadDoc As New iTextSharp.text.Document(iTextReader.GetPageSizeWithRotation(1))
            Dim iTextWriter As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(iTextSharpReadDoc, memStrm)
            ' The rewritten copy is written as PDF 1.4 so that PdfSharp can open it when the
            ' original could not be opened.
            iTextWriter.PdfVersion = iTextSharp.text.pdf.PdfWriter.VERSION_1_4

            ''Open the document for writing
            iTextSharpReadDoc.Open()
            Dim cb As iTextSharp.text.pdf.PdfContentByte = iTextWriter.DirectContent
            Dim impPg As iTextSharp.text.pdf.PdfImportedPage
            Dim impPgRotation As Integer

            ''For each page in the original pdf, read it in and scan it into the output doc
            For i As Integer = 0 To iTextNumPages - 1

                ' iTextSharp page numbers start at 1, hence i + 1. The size must be set before
                ' NewPage so it applies to the page being started.
                iTextSharpReadDoc.SetPageSize(iTextReader.GetPageSizeWithRotation(i + 1))
                iTextSharpReadDoc.NewPage()
                impPg = iTextWriter.GetImportedPage(iTextReader, i + 1)

                ''Check and apply the rotation property
                impPgRotation = iTextReader.GetPageRotation(i + 1)

                If impPgRotation = 90 Then
                    ' For pages rotated 90 degrees, this matrix turns the imported page a
                    ' quarter turn. It then shifts it up by the rotated height so it lands inside
                    ' the page. For example, an A4 page of 595x842 rotated 90 has a rotated size
                    ' of 842x595, so it is shifted up by 595.
                    cb.AddTemplate(impPg, 0, -1.0F, 1.0F, 0, 0, iTextReader.GetPageSizeWithRotation(i + 1).Height)
                ElseIf impPgRotation = 270 Then
                    ' For pages rotated 270 degrees, the quarter turn goes the other way, and the
                    ' page is shifted right by the rotated width so it lands inside the page.
                    cb.AddTemplate(impPg, 0, 1.0F, -1.0F, 0, iTextReader.GetPageSizeWithRotation(i + 1).Width, 0)
                Else
                    cb.AddTemplate(impPg, 1.0F, 0, 0, 1.0F, 0, 0)
                End If

            Next

            ' Without this, closing the document would also close memStrm, and the caller could no
            ' longer read it into PdfSharp.
            iTextWriter.CloseStream = False
            iTextSharpReadDoc.Close()

            ReturnCompatiblePdfFromInputStream = memStrm

        Catch ex As Exception
            ' Any failure while rewriting, including a file iTextSharp cannot read, returns
            ' Nothing, and the caller counts the file as incompatible.
            ReturnCompatiblePdfFromInputStream = Nothing
        Finally
            If iTextReader IsNot Nothing Then iTextReader.Close()
        End Try
    End Function

End Class
