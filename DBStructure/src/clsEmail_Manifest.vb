Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary

''' <summary>
''' Renders a manifest as one PDF, with a CMR label for each consignment appended, and returns it as
''' a single attachment.
''' </summary>
Public Class clsEmail_Manifest
	  Implements IDisposable

    ''' <summary>
    '''  Get Attachment PDF Files path
    ''' </summary>
    ''' <param name="sOutputFolder">Output path</param>
    ''' <param name="typEmailLogLines">Manifest email log line record</param>
    ''' <param name="typConnection">database connection</param>
    ''' <returns>List of attchement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMailAttachments(ByVal sOutputFolder As String,
                                             ByVal typEmailLogLines As cls_EmailLogLines,
                                             ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        Dim Attachments As New List(Of Net.Mail.Attachment)

        Try

            Dim lManifestID As Long = typEmailLogLines.RefID             'RefID holds the manifest ID

            ' This doubles as the success flag. It starts True and is cleared by any failed label
            ' print or merge, which suppresses the attachment.
            Dim bDefaultOnly As Boolean = True

            ' Removes a trailing lowercase ".pdf" from the full path to get the base name that all
            ' reports write to. Example: folder "Out\" with "M42.pdf" gives base "Out\M42", and
            ' the manifest is written to "Out\M42.PDF".
            Dim _rgx As New Text.RegularExpressions.Regex("\.pdf$")
            Dim PDFGuid As String = _rgx.Replace(sOutputFolder & typEmailLogLines.TextField3, "")

            Dim lstConsignmentIDs As New List(Of Long)

            Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, False)

            ' DISTINCT gives each consignment one label, even when it appears on several manifest
            ' lines.
            Dim sSQL As String = "SELECT DISTINCT ConsignmentID from TMS_Manifestline where ManifestID=" & lManifestID
            Dim dsConsignmentIDs As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            '' Get the Consignment IDs from the Manifest
            If typConnection.dbcConnector.DatasetIsEmpty(dsConsignmentIDs) = TrueFalseErrorType.False Then
                ' When the manifest has no lines the list stays empty, and only the manifest
                ' itself is attached.
                lstConsignmentIDs = (From x In dsConsignmentIDs.Tables(0) Select Long.Parse(x.Item("ConsignmentID").ToString)).ToList
            End If

            Dim eJobType As e_ManifestJobType

            '' Execute the correct job type - if both From and To Depot are the same then its a Delivery.
            If typManifest.FromDepotID = typManifest.ToDepotID Then
                eJobType = e_ManifestJobType.Delivery
            Else
                eJobType = e_ManifestJobType.Collection
            End If

            Dim objDefaults As New clsDefaultValueVar(typConnection, "MANIFEST")
            '' Load settings from the DB defaults - by default the consignment reports are not printed.
            If Val(objDefaults.GetValue("SHOW_PRINT_DRIVER_MANIFEST", EnumReturnValue.Value)) = clsYesNoVar.Yes(typConnection) Then
                Dim typReport As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Driver_Manifest, enumLANTAVIAFormsOutputDestination.PDF_Filestream)
                Try
                    typReport.Criteria("ManifestID") = lManifestID
                    ' Both manifest variants write to the base name plus ".PDF". That file is the
                    ' merge target for the labels and the file that gets attached.
                    typReport.ReportFilename = PDFGuid & ".PDF"
                    typReport.Print()
                Finally
                    typReport.Dispose()
                End Try
            Else
                'Print new Manifest Report with returns barcode and name
                clsPrintManifest.PrintManifestLANTAVIAForm(typConnection, eJobType, lManifestID, False, Nothing, True, PDFGuid & ".PDF")

            End If

            If bDefaultOnly And lstConsignmentIDs.Count > 0 Then

                Dim typReport As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.CMR_Label) With {.ReportDestination = enumLANTAVIAFormsOutputDestination.PDF_Filestream}
                Try
                    Dim iCtr As Long = 1
                    Dim bFirst As Boolean = False
                    For Each lngNum In lstConsignmentIDs
                        typReport.Criteria("ConsignmentID") = lngNum
                        typReport.SetLegacyArguments(lngNum)
                        ' Each label gets its own numbered file starting at 1, for example
                        ' "Out\M42_Consignment_1.PDF", before being merged.
                        Dim psFileNameTmp As String = PDFGuid & "_Consignment_" & iCtr & ".PDF"
                        typReport.ReportFilename = psFileNameTmp
                        bDefaultOnly = typReport.Print()
                        If Not bDefaultOnly Then
                            Exit For
                        End If

                        'Add CMR Labels to end of Manifest
                        bDefaultOnly = clsCommonFunctions.MergePDFFiles("", psFileNameTmp, PDFGuid & ".PDF", bFirst, typConnection)
                        If Not bDefaultOnly Then
                            Exit For
                        End If
                        iCtr += 1
                    Next
                Finally
                    typReport.Dispose()
                End Try
            End If


            If bDefaultOnly Then
                ' The attachment shows the logged file name, while the data is read from the base
                ' name plus ".PDF".
                Dim ct As New net.mime.ContentType("application/pdf")
                ct.Name = typEmailLogLines.TextField3
                Dim attachment As New Net.Mail.Attachment(PDFGuid & ".PDF", ct)
                Attachments.Add(attachment)
            End If

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Attachments

    End Function

#Region " IDisposable Support "

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class holds no resources, so only the flag is set.
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class 'clsEmail_Manifest
