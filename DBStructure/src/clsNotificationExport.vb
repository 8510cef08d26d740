' Builds outbound notification payloads from a configured field list and DataView query results,
' in CSV, XML, JSON or image (PDF, PNG, JPG, TIF) form. It either writes them to a local folder or
' delivers them by FTP, SFTP or HTTP POST. Every export starts from the same inputs: an event
' setup, the configured fields, the catalogue of available fields, and a list of DataViews whose
' first entry is the main data and whose later entries are add-sub data. GetNotificationFileName
' derives the target name, GetExportStream dispatches to the format-specific stream builders, and
' the delivery methods run once per entry returned by GetImageSourceFieldList. JSON is produced by
' first building the XML document and then converting it, so the XML field layout rules shape both
' formats. POD, POP and consignment images come either from stored PDF files under a configured
' folder or from rendered reports.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Xml
Imports PdfSharp.Pdf
Imports DevExpress.Pdf
Imports CommonLibrary
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports System.Security.Cryptography
Imports FluentFTP
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsNotificationExport
    Private Const FIELDNAME_PODIMAGEFILENAME As String = "PODImageFileName"  'Delivery notification images can be stored as files on server
    Private Const FIELDNAME_PODREPORT As String = "PODReport"                'Delivery notification images can be generated from database data using crystal reports
    Private Const FIELDNAME_POPREPORT As String = "POPReport"                'Pop(pickup on prepaid) images can be generated from database data using crystal reports
    ''' <summary>
    ''' Pseudo field name that turns on either-POD mode even when the client preference is off. In
    ''' that mode the export uses a rendered POD report when the row's PODID is above zero, and
    ''' otherwise the stored image file named in PODImageFileName. The CSV, XML and image paths all
    ''' compare field names against it case-insensitively through ToLower.
    ''' </summary>
    Private Const FIELDNAME_PODEITHER As String = "POD_Either_File"
    Private Const FIELDNAME_ConsignmentLabels As String = "ConsignmentLabels"
    Private Const FIELDNAME_ConsignmentPrint As String = "ConsignmentPrint"
    Private Const FILENAME As String = "Filename"
    ''' <summary>
    ''' Maps an image source field to the shorter suffix that GetNotificationFileName appends when
    ''' several images are produced. Any field not listed is appended under its own name, so
    ''' ConsignmentLabels gives "_Label" while PODReport stays "_PODReport". The lookup uses the
    ''' default ordinal comparer, so the key must match the constant's exact case.
    ''' </summary>
    Private Shared ReadOnly _dicFieldNameMap As Dictionary(Of String, String) = New Dictionary(Of String, String) From
            {
            {FIELDNAME_ConsignmentLabels, "Label"},
            {FIELDNAME_ConsignmentPrint, "Consignment"}
            }

    ''' <summary>
    ''' Lists the image source field names that a notification must be produced for, one entry per
    ''' configured field, so the delivery methods can loop and create one image per entry. Only the
    ''' image data types read the field list. For every other type, and for an image type with no
    ''' configured fields, the result is a single Nothing entry, so callers still make exactly one
    ''' pass and GetNotificationFileName adds no suffix. Duplicates are kept, so two fields that
    ''' resolve to the same name produce two passes.
    ''' </summary>
    Public Shared Function GetImageSourceFieldList(eNotificationDataType As eNotificationDataType,
                                                   typEventSetup As cls_EventSetup,
                                                   lstFields As List(Of cls_EventFieldSetup),
                                                   lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                   lstData As List(Of DataView),
                                                   typConnection As IConnectionVars) As List(Of String)

        Dim sFieldList As New List(Of String)
        Select Case eNotificationDataType
            Case eNotificationDataType.ImagePDF, eNotificationDataType.ImagePNG, eNotificationDataType.ImageJPG, eNotificationDataType.ImageTIF
                'Get field value from list fields.
                'If no alias specified, use field name from lstAvailableFields
                For Each typField In lstFields
                    Dim sFieldName = typField.Alias

                    ' A non-blank alias always wins. Only a blank alias with a positive
                    ' EventFieldID that matches an available field falls back to that field's
                    ' FieldName. If the alias is blank and nothing matches, the blank or Nothing
                    ' alias is still added, which gives a pass with no image source.
                    If String.IsNullOrWhiteSpace(sFieldName) AndAlso typField.EventFieldID > 0 AndAlso lstAvailableFields.Exists(Function(x) x.ID = typField.EventFieldID) Then
                        Dim typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = typField.EventFieldID)
                        If typAvailable.ID > 0 Then
                            sFieldName = typAvailable.FieldName
                        End If
                    End If
                    sFieldList.Add(sFieldName)
                Next
        End Select

        If sFieldList.Count <= 0 Then
            ' none passed in - this is intentional as it corresponds to typEvent.ImageSourceField = String.Empty
            sFieldList.Add(Nothing)
        End If

        Return sFieldList
    End Function

    ''' <summary>
    ''' Builds the full output path for a notification from the event's FileName template,
    ''' FileExtension and FileLocation, filling placeholders from the first row of the data. The
    ''' steps run in a fixed order: image suffix, extension, date and time tokens, field tokens,
    ''' empty-name default, removal of numbered brackets and illegal characters, and finally
    ''' combining with the folder. The stripping runs after substitution, so unwanted characters
    ''' that arrive in data values are removed as well.
    ''' </summary>
    Public Shared Function GetNotificationFileName(typEventSetup As cls_EventSetup,
                                                   lstFields As List(Of cls_EventFieldSetup),
                                                   lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                   lstData As List(Of DataView),
                                                   typConnection As IConnectionVars,
                                                   Optional sImageSourceField As String = Nothing) As String
        Dim sFileName = typEventSetup.FileName

        'If multiple image sources are configured, then add the field name we are using as the image source to the ending of the file name
        If Not String.IsNullOrWhiteSpace(sImageSourceField) Then
            ' Example: FileName "Export" with sImageSourceField "ConsignmentPrint" becomes
            ' "Export_Consignment", and with "POPReport" it becomes "Export_POPReport". A blank or
            ' Nothing source adds nothing, which is how single-image exports keep the plain name.
            sFileName += $"_{If(_dicFieldNameMap.ContainsKey(sImageSourceField), _dicFieldNameMap(sImageSourceField), sImageSourceField)}"
        End If
        ' Every dot in the configured extension is removed before a single dot is added back. So
        ' "csv" and ".csv" both end as "Export.csv", and a dotted extension such as ".tar.gz"
        ' collapses to "targz".
        sFileName = sFileName & "." & typEventSetup.FileExtension.Replace(".", "")

        ' DATE becomes day, month and four-digit year with no separators. TIME becomes the 12-hour
        ' hour and minute followed by AM or PM, with no seconds, so two runs in the same minute
        ' produce the same name. Both checks and replacements are case-sensitive, so only the
        ' upper-case tokens are recognised.
        If sFileName.Contains("<<DATE>>") Then sFileName = Replace(sFileName, "<<DATE>>", DateTime.Today.ToString("ddMMyyyy"))
        If sFileName.Contains("<<TIME>>") Then sFileName = Replace(sFileName, "<<TIME>>", DateTime.Now.ToString("hhmmtt"))

        'First substitute values into file name from the available fields
        For Each typField In lstAvailableFields
            ' Field tokens are matched in upper case. The field name is wrapped in double angle
            ' brackets and upper-cased, and VB Replace compares case-sensitively by default, so a
            ' template must write <<CONSIGNMENT_NUMBER>> for a field named Consignment_Number. A
            ' token written in mixed case is left alone here. After the angle-bracket characters
            ' are stripped further down, it ends up in the name as the bare word.
            Dim sField As String = $"<<{typField.FieldName}>>".ToUpper

            If lstData IsNot Nothing Then
                For Each dtv In lstData
                    ' Only the first row of each view is used. Byte-array columns and DBNull
                    ' values are skipped, so a binary or missing value leaves its token in place.
                    ' Views are scanned in order, and once the first view with a usable value has
                    ' replaced the token, later views find nothing left to replace. Example:
                    ' template "POD_<<CONSIGNMENT_NUMBER>>" with a first-row value ABC123 gives
                    ' "POD_ABC123".
                    If dtv.Count > 0 AndAlso dtv.Table.Columns.Contains(typField.FieldName) AndAlso dtv.Table.Columns(typField.FieldName).DataType IsNot GetType(Byte()) AndAlso Not IsDBNull(dtv(0)(typField.FieldName)) Then
                        Dim sReplace As String = dtv(0)(typField.FieldName)
                        sFileName = Replace(sFileName, sField, sReplace)
                    End If
                Next
            End If
        Next

        'Get appropriate default name for -1 value used when adding new notification profile
        Dim eType As eEventType = CInt(ManageParameters.clsParam.GetParam(typEventSetup.EventTypeID, "EVENTTYPE", typConnection.chlHandler).NumField1)
        ' This default applies when the template produced nothing but the extension; for example,
        ' an empty FileName with extension csv leaves just ".csv". The name then becomes the event
        ' type's enum name, an underscore, today's date in ddMMyyyy form and the extension. If an
        ' image suffix was added, the name is more than the extension, so this default does not
        ' apply.
        If sFileName.Trim = ("." & typEventSetup.FileExtension.Replace(".", "")).Trim Then sFileName = eType.ToString() & "_" & DateTime.Today.ToString("ddMMyyyy") & sFileName.Trim
        'Remove any (*) numbers eg BE(1) as these are used to create BE(1) BC(1) BC(2) bookings with DebtorEvent feature

        sFileName = sFileName.Trim()
        ' ExplicitCapture makes the unnamed group non-capturing, because only the whole match is
        ' used. The two patterns remove a parenthesised number of one or two digits anywhere in
        ' the name. So "BE(1)_ABC.csv" and "BC(12)_ABC.csv" become "BE_ABC.csv" and "BC_ABC.csv",
        ' while "(123)" or "(a)" is kept.
        Dim Pattern As New Regex("(\(\d\))", RegexOptions.ExplicitCapture)
        Dim Pattern2 As New Regex("(\(\d\d\))", RegexOptions.ExplicitCapture)
        sFileName = Pattern.Replace(sFileName, "")
        sFileName = Pattern2.Replace(sFileName, "")
        'When filename is something like TT\tnt we need to replace all \ character with empty string
        sFileName = Replace(sFileName, "\", "")
        ' Forward slashes are removed as well, so a substituted value such as "A/B" becomes "AB"
        ' instead of adding a subfolder. The folder comes only from FileLocation when the name is
        ' combined at the end.
        sFileName = Replace(sFileName, "/", "")
        sFileName = Replace(sFileName, "?", "")
        sFileName = Replace(sFileName, ":", "")
        sFileName = Replace(sFileName, "*", "")
        sFileName = Replace(sFileName, "|", "")
        sFileName = Replace(sFileName, ">", "")
        sFileName = Replace(sFileName, "<", "")
        sFileName = Replace(sFileName, Chr(34), "")

        'Trim any invalid characters from the filename
        Dim sInvalidChars As String = New String(Path.GetInvalidFileNameChars()) & New String(Path.GetInvalidPathChars())
        ' On Windows the framework's invalid file-name characters include the control characters,
        ' so a tab or line break picked up from a data value is dropped here. The name was trimmed
        ' before these removals, so a space left next to a removed character stays; "ABC *" ends
        ' as "ABC ".
        For Each [cChar] As Char In sInvalidChars
            sFileName = sFileName.Replace([cChar].ToString(), "")
        Next

        ' Path.Combine returns the bare name when FileLocation is empty. The file exports use the
        ' result as a local path, and the FTP and SFTP uploads use it as the name they send.
        sFileName = Path.Combine(typEventSetup.FileLocation, sFileName)
        Return sFileName
    End Function

    ''' <summary>
    ''' Routes a data type to its stream builder. CSV, XML and JSON ignore sImageSourceField and
    ''' lstErrors, and the four image types share one builder that uses both. Any other data type
    ''' falls through and returns Nothing; the FTP path logs that as having no export data, and the
    ''' API path ends in its pre-request failure handler. The CSV, XML and JSON streams come back at
    ''' position zero, while an image stream is returned wherever its last writer stopped.
    ''' </summary>
    Public Shared Function GetExportStream(eExportType As eNotificationDataType,
                                            typEvent As cls_EventSetup,
                                            lstFields As List(Of cls_EventFieldSetup),
                                            lstAvailableFields As List(Of cls_EventFieldAvailable),
                                            lstData As List(Of DataView),
                                            typConnection As IConnectionVars,
                                            lstErrors As List(Of String),
                                            sImageSourceField As String) As MemoryStream

        Dim fstStream As MemoryStream = Nothing
        Select Case eExportType
            Case eNotificationDataType.FlatFile
                fstStream = ExportNotification_CSVStream(typEvent, lstFields, lstAvailableFields, lstData, typConnection)

            Case eNotificationDataType.XML
                fstStream = ExportNotification_XMLStream(typEvent, lstFields, lstAvailableFields, lstData, typConnection)

            Case eNotificationDataType.JSON
                fstStream = ExportNotification_JSONStream(typEvent, lstFields, lstAvailableFields, lstData, typConnection)

            Case eNotificationDataType.ImagePDF, eNotificationDataType.ImagePNG, eNotificationDataType.ImageJPG, eNotificationDataType.ImageTIF
                fstStream = ExportNotification_ImageStream(typEvent, lstFields, lstAvailableFields, lstData, typConnection, lstErrors, sImageSourceField)

        End Select

        Return fstStream
    End Function
    ''' <summary>
    ''' Retrieve extra info from data to add to error logging.
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetExtraLoggingInfo(typEvent As cls_EventSetup, lstData As List(Of DataView), typConnection As clsConnectionVars) As String
        ' Builds a multi-line summary of the event for an exception's ExtraInfo entry. It resolves
        ' the data type, event type and delivery type IDs to enum names through the parameter
        ' table. Optional lines appear only when the Url, ImageSourceField or FileLocation is
        ' non-empty. A failure during the lookups is logged and the text built so far is returned,
        ' so the caller's own catch block still gets a string.
        Dim sExtra As String = String.Empty
        Try
            Dim eDataType As eNotificationDataType = clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEvent.DataTypeID)
            Dim eEventType As eEventType = clsParamVar.GetEnum(typConnection, "EVENTTYPE", typEvent.EventTypeID)
            Dim eDeliveryType As eNotificationDeliveryType = clsParamVar.GetEnum(typConnection, "NOTIFICATION_DELIVERYTYPE", typEvent.DeliveryTypeID)
            sExtra = $"Event Type: {eEventType} {Environment.NewLine}"
            sExtra &= $"Data Type: {eDataType} {Environment.NewLine}"
            sExtra &= $"Delivery Type: {eDeliveryType} {Environment.NewLine}"
            If Not String.IsNullOrEmpty(typEvent.Url) Then
                sExtra &= $"Url: {typEvent.Url} {Environment.NewLine}"
            End If
            If Not String.IsNullOrEmpty(typEvent.ImageSourceField) Then
                sExtra &= $"ImageSourceField: {typEvent.ImageSourceField} {Environment.NewLine}"
            End If
            If Not String.IsNullOrEmpty(typEvent.FileLocation) Then
                sExtra &= $"FileLocation: {typEvent.FileLocation} {Environment.NewLine}"
            End If
            ' Consignment_Number and DebtorNo are read from the first row of the first view only.
            ' lstData(0)(0) needs that view to have at least one row; an empty view raises inside
            ' the Try and ends the summary early.
            If lstData.Any() AndAlso lstData(0).Table.Columns.Contains("Consignment_Number") Then
                sExtra &= $"Consignment Number: {lstData(0)(0)("Consignment_Number")} {Environment.NewLine}"
            End If
            If lstData.Any() AndAlso lstData(0).Table.Columns.Contains("DebtorNo") Then
                sExtra &= $"DebtorNo: {lstData(0)(0)("DebtorNo")} {Environment.NewLine}"
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sExtra
    End Function

#Region "CSV Functions"
    ''' <summary>
    ''' Create the csv file notification
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_CSVFile(typEvent As cls_EventSetup,
                                                      lstFields As List(Of cls_EventFieldSetup),
                                                      lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                      lstData As List(Of DataView),
                                                      typConnection As IConnectionVars) As Boolean

        ' Writes the CSV notification to disk at the path from GetNotificationFileName and reports
        ' success. An empty field list returns False before any file work. The folder is created
        ' when missing, an existing file of the same name is deleted, and a new FileStream is
        ' handed to WriteCSVFile, which closes it. Access failures and any other exception are
        ' logged with the event summary and give False.
        Dim bRet As Boolean = False

        Try
            If lstFields.Count = 0 Then
                Return False
            End If

            Dim fstStream As Stream
            Dim sFileName As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection)

            Dim sFileLocation As String = typEvent.FileLocation
            ' CreateDirectory builds every missing level of the path in one call. An exception
            ' from it is swallowed here; File.Create then fails on the missing folder, and the
            ' outer handlers log that and return False.
            If Not Directory.Exists(sFileLocation) Then
                Try 'll try to create the folder in case there are multiple folder levels
                    If Directory.CreateDirectory(sFileLocation).Exists = False Then
                        Return False
                    End If
                Catch ex As Exception

                End Try
            End If

            ' If the existing file cannot be deleted, for example while another process has it
            ' open, the method returns False at once and nothing is logged.
            If File.Exists(sFileName) Then 'Try deleting the file first
                Try
                    File.Delete(sFileName)
                Catch ex As Exception
                    Return False
                End Try
            End If
            ' File.Create returns a FileStream, and WriteCSVFile recognises it by its exact type
            ' and closes it once the data is written.
            fstStream = File.Create(sFileName)

            If fstStream IsNot Nothing Then
                bRet = WriteCSVFile(fstStream, typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            End If

            Return bRet

        Catch ex As UnauthorizedAccessException
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False

        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' create the export data for the csv notification
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_CSVStream(typEvent As cls_EventSetup,
                                                         lstFields As List(Of cls_EventFieldSetup),
                                                         lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                         lstData As List(Of DataView),
                                                         typConnection As IConnectionVars) As MemoryStream

        Try
            ' Builds the CSV in a MemoryStream for the FTP and API paths. An empty field list
            ' gives Nothing. Otherwise the stream is rewound and returned even when WriteCSVFile
            ' reports failure, in which case it holds whatever was written before the error.
            If lstFields.Count = 0 Then
                Return Nothing
            End If

            Dim fstStream As Stream = New MemoryStream
            Dim bRet As Boolean = WriteCSVFile(fstStream, typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            ' WriteCSVFile opened its writer with leaveOpen set for a memory stream, so the stream
            ' is still usable here and can be rewound for the caller.
            Dim msStream As MemoryStream = fstStream
            msStream.Position = 0

            Return CType(msStream, MemoryStream)

        Catch ex As UnauthorizedAccessException
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary> Writes the csv notification file. </summary>
    ''' <param name="fstStream">       The writer used to write to the notification file </param>
    ''' <param name="typEvent"></param> 
    ''' <param name="lstFields">        The fields information.</param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <returns></returns>
    Private Shared Function WriteCSVFile(ByRef fstStream As Stream,
                                         typEvent As cls_EventSetup,
                                         lstFields As List(Of cls_EventFieldSetup),
                                         lstAvailableFields As List(Of cls_EventFieldAvailable),
                                         lstData As List(Of DataView),
                                         typConnection As IConnectionVars) As Boolean

        ' Shared writer for both the file and the memory variants. It copies the main view, picks
        ' an encoding and writes an optional header. It then writes one line per main row, or one
        ' line per sub-row and main-row pair when the add-sub data supplies a configured field. A
        ' FileStream is closed at the end, while a MemoryStream is flushed and left open for the
        ' caller. Errors are logged and give False.
        Dim writer As StreamWriter = Nothing

        Try
            'Setup the file header row
            Dim sHeaderLine As String = ""
            Dim sDetailLine As String = ""
            ' lstData(0) must exist; an empty list raises here and is logged as a write failure.
            ' The second view counts as sub data only when it has at least one row, so an empty
            ' add-sub result behaves as if there were none.
            Dim dtvMain As DataView = lstData(0)
            Dim dtvSub As DataView = Nothing
            If lstData.Count > 1 AndAlso lstData(1).Count > 0 Then
                dtvSub = lstData(1)
            End If

            'Make sure dataview filter and sort is carried over when we copy
            'the dataview - otherwise we get problems with multiple events for a debtor
            'and the wrong booking data being used!
            Dim sFilter As String = dtvMain.RowFilter
            Dim sSort As String = dtvMain.Sort

            'bIsCommaDelimit used to treat commas differently to other delimiters so double quotes are used around fields
            'when commas are in the data
            Dim bIsCommaDelimit As Boolean = typEvent.FieldSeparator.Trim = ","
            Dim bNoHeaderRow As Boolean = Not (typEvent.FileIncludesHeaders = YesNoType.Yes)
            ' A new DataView over the same table gets the original RowFilter and Sort reapplied.
            ' The rows written are then exactly the caller's filtered and ordered set, while the
            ' caller's own view object is not used for writing.
            dtvMain = New DataView(dtvMain.Table)
            dtvMain.RowFilter = sFilter
            dtvMain.Sort = sSort
            'write to the file, this can be at any location on the computer
            Dim bIsMemoryStream As Boolean = False
            ' The exact-type test means only a real MemoryStream keeps the stream open after the
            ' writer is done, and only a real FileStream is closed. Any other stream type is
            ' flushed but neither closed nor marked to stay open.
            If fstStream.GetType() Is GetType(MemoryStream) Then
                bIsMemoryStream = True
            End If
            ' Comma-separated output is written as ASCII, in which any character outside 7-bit
            ' ASCII is replaced by a question mark. Any other separator uses UnicodeEncoding,
            ' which is UTF-16 little-endian and writes a byte-order mark at the start. The 1024 is
            ' the writer's buffer size.
            If bIsCommaDelimit Then
                writer = New StreamWriter(fstStream, New ASCIIEncoding, 1024, bIsMemoryStream)
            Else
                writer = New StreamWriter(fstStream, New UnicodeEncoding, 1024, bIsMemoryStream)
            End If

            ' The header row is written only when FileIncludesHeaders is exactly Yes; every other
            ' value omits it.
            If Not bNoHeaderRow Then
                sHeaderLine = GetCSVHeaderLine(lstFields, lstAvailableFields, typEvent.FieldSeparator, typConnection)
                'Write the file header row
                writer.WriteLine(sHeaderLine)
            End If

            'MC20170309 - GAP20169
            'Add-sub data into main data if add-sub data has columns that match main data - just process first record in add-sub data
            Dim bDataInMainDataView As Boolean = False
            ' Decides whether rows are multiplied by the sub data. The loop stops at the first
            ' configured field whose name matches a column name of the second view exactly; the
            ' name is the alias, or the available field name when the alias is empty. The
            ' comparison is case-sensitive string equality, so a field named "debtorno" does not
            ' pair with a column "DebtorNo".
            For Each typField In lstFields
                Dim sFieldName = typField.Alias
                If String.IsNullOrEmpty(sFieldName) AndAlso typField.EventFieldID > 0 AndAlso lstAvailableFields.Exists(Function(x) x.ID = typField.EventFieldID) Then
                    Dim typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = typField.EventFieldID)
                    If typAvailable.ID > 0 Then
                        sFieldName = typAvailable.FieldName
                    End If
                End If
                If dtvSub IsNot Nothing AndAlso dtvSub.Count > 0 Then
                    'Does this field exists in sub-data?
                    For Each dc As DataColumn In dtvSub.Table.Columns
                        If dc.ColumnName = sFieldName Then
                            bDataInMainDataView = True
                            Exit For
                        End If
                    Next
                End If
                If bDataInMainDataView = True Then Exit For
            Next

            ' Example: with 2 main rows, 3 sub rows and a matching field, the else branch writes 6
            ' lines ordered by sub row first. Sub row 0 is written with main rows 0 and 1, then
            ' sub row 1 with both, then sub row 2 with both. Without a match, every main row is
            ' written once and the sub view is ignored.
            If dtvSub Is Nothing OrElse bDataInMainDataView = False Then
                'Write out all of the detail lines first from main data
                For iRow As Integer = 0 To dtvMain.Count - 1
                    'Write the file detail line
                    sDetailLine = GetCSVDetailLine(iRow, 0, lstFields, lstAvailableFields, typEvent.FieldSeparator, dtvMain, Nothing, typEvent, typConnection)
                    writer.WriteLine(sDetailLine)
                Next
            Else
                'Write out all of the detail lines required for each row in child data of Add-Sub data query
                For iSubRow As Integer = 0 To dtvSub.Count - 1
                    For iRow As Integer = 0 To dtvMain.Count - 1
                        'Write the file detail line
                        sDetailLine = GetCSVDetailLine(iRow, iSubRow, lstFields, lstAvailableFields, typEvent.FieldSeparator, dtvMain, dtvSub, typEvent, typConnection)
                        writer.WriteLine(sDetailLine)
                    Next
                Next
            End If


            'Flush and Close the notification file
            writer.Flush()
            ' Only a FileStream is closed, which also closes the file. A MemoryStream must stay
            ' open because the stream variant rewinds and returns it. The Finally block performs
            ' the same close when an exception skips this point.
            If fstStream.GetType() Is GetType(FileStream) Then
                writer.Close()
                writer = Nothing
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Finally
            If writer IsNot Nothing AndAlso fstStream.GetType() Is GetType(FileStream) Then
                If Not IsNothing(writer) Then writer.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Joins the display names of all configured fields into one header line. Each name is the
    ''' alias, or the available field's FieldName when the alias is empty, with one trailing dot
    ''' removed. With a comma separator each name is quoted and embedded quotes are doubled;
    ''' otherwise names are written raw with the configured separator. Example: "Con No" and
    ''' "Weight." give "Con No","Weight" with commas and Con No|Weight with a pipe. A name that is
    ''' still Nothing makes EndsWith raise, which is logged and leaves the header as built so far.
    ''' </summary>
    Private Shared Function GetCSVHeaderLine(lstFields As List(Of cls_EventFieldSetup),
                                             lstAvailableFields As List(Of cls_EventFieldAvailable),
                                             sFieldSeparator As String,
                                             typConnection As IConnectionVars) As String
        Dim sHeaderLine As String = ""
        Try
            Dim bIsCommaDelimit = sFieldSeparator.Trim = ","
            'Setup the file header row
            For iCol As Integer = 0 To lstFields.Count - 1
                Dim sName As String = lstFields(iCol).Alias
                'MC20170309 - GAP20169
                'If not alias for field, then use field name from db
                If String.IsNullOrEmpty(sName) AndAlso lstFields(iCol).EventFieldID > 0 AndAlso lstAvailableFields.Exists(Function(x) x.ID = lstFields(iCol).EventFieldID) Then
                    Dim typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = lstFields(iCol).EventFieldID)
                    If typAvailable.ID > 0 Then
                        sName = typAvailable.FieldName
                    End If
                End If
                'Tidy up ending
                If sName.EndsWith(".") Then sName = sName.Substring(0, sName.Length - 1)

                ' The comma test trims the separator, so " , " counts as a comma and a plain comma
                ' is written in its place. The header and the detail lines apply the same rule, so
                ' their columns line up.
                If bIsCommaDelimit Then
                    sHeaderLine = sHeaderLine + """" + sName.Replace("""", """""") + """"
                Else
                    sHeaderLine = sHeaderLine + sName
                End If

                If bIsCommaDelimit Then
                    sHeaderLine = sHeaderLine + ","
                Else
                    sHeaderLine = sHeaderLine + sFieldSeparator
                End If

            Next

            'Remove extra comma - tidies up the end of row
            If bIsCommaDelimit Then
                ' Only one trailing separator is removed. An empty header would make this
                ' Substring raise, but the export methods return early on an empty field list, so
                ' at least one name has been added by this point.
                If sHeaderLine.Substring(sHeaderLine.Length - 1) = "," Then sHeaderLine = sHeaderLine.Substring(0, sHeaderLine.Length - 1)
                Return sHeaderLine
            Else
                If sHeaderLine.EndsWith(sFieldSeparator) Then sHeaderLine = sHeaderLine.Substring(0, sHeaderLine.Length - sFieldSeparator.Length)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sHeaderLine
    End Function

    ''' <summary>
    ''' Builds one CSV data line for main row iRow and, when sub data is given, sub row iSubRow.
    ''' Each configured field is looked up in a fixed order: its available field name in the main
    ''' view, then its alias in the main view, then the same two names in the sub view. A field
    ''' found nowhere writes a single space, so later values keep their column positions. Exceptions
    ''' are logged and the line built so far is returned.
    ''' </summary>
    Private Shared Function GetCSVDetailLine(iRow As Integer,
                                             iSubRow As Integer,
                                             lstFields As List(Of cls_EventFieldSetup),
                                             lstAvailableFields As List(Of cls_EventFieldAvailable),
                                             sFieldSeparator As String,
                                             dtvData As DataView,
                                             dtvSubData As DataView,
                                             typEventSetup As cls_EventSetup,
                                             typConnection As IConnectionVars) As String
        Dim sDetailLine As String = ""
        Try
            'Get the data row to work with
            Dim drvMain As DataRowView = dtvData(iRow)
            Dim drvSub As DataRowView = Nothing
            If dtvSubData IsNot Nothing AndAlso dtvSubData.Count >= iSubRow Then
                drvSub = dtvSubData(iSubRow)
            End If

            Dim bIsCommaDelimit = sFieldSeparator.Trim = ","
            For iCol As Integer = 0 To lstFields.Count - 1
                ' IsDBNull on the ExportFormat property only catches a DBNull value. A Nothing
                ' format passes through and is treated as no format by String.IsNullOrEmpty in
                ' AddCSVFieldValue.
                Dim sFormat = If(IsDBNull(lstFields(iCol).ExportFormat), "", lstFields(iCol).ExportFormat)
                Dim sName As String = lstFields(iCol).Alias
                Dim sSourceName As String = ""
                'MC20170309 - GAP20169
                'Get the source field name from db
                If lstFields(iCol).EventFieldID > 0 AndAlso lstAvailableFields.Exists(Function(x) x.ID = lstFields(iCol).EventFieldID) Then
                    ' Unlike the header, the source name is looked up whether or not an alias is
                    ' set. The data column is therefore found by its real field name even when the
                    ' header shows an alias.
                    Dim typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = lstFields(iCol).EventFieldID)
                    If typAvailable.ID > 0 Then sSourceName = typAvailable.FieldName
                End If

                'First column shouldnt add a sFieldSeparator in front of its value eg commmas make it look like the wrong column has a null value
                If iCol > 0 Then
                    ' The separator goes before every value except the first, so a line never ends
                    ' with a separator. With a pipe and three fields the line reads A|B|C.
                    If bIsCommaDelimit Then
                        sDetailLine = sDetailLine + ","
                    Else
                        sDetailLine = sDetailLine + sFieldSeparator
                    End If
                End If

                'MC20170309 - GAP20169. First use source name as this is what is configured on imports
                'If this doesnt get a value then use the alias name eg "Network". Alias name is considered a value from htere
                If dtvData.Table.Columns.Contains(sSourceName) Then
                    ' Example: a field with alias "Network" linked to available field
                    ' "NetworkCode" reads column NetworkCode when the main view has it. It falls
                    ' back to a column named Network, and only then tries the sub view with the
                    ' same two names.
                    sDetailLine += AddCSVFieldValue(drvMain, sSourceName, typEventSetup.ImageFormatID, bIsCommaDelimit, typConnection, sFormat)
                ElseIf dtvData.Table.Columns.Contains(sName) Then
                    sDetailLine += AddCSVFieldValue(drvMain, sName, typEventSetup.ImageFormatID, bIsCommaDelimit, typConnection, sFormat)
                ElseIf dtvSubData IsNot Nothing AndAlso dtvSubData.Table.Columns.Contains(sSourceName) Then
                    sDetailLine += AddCSVFieldValue(drvSub, sSourceName, typEventSetup.ImageFormatID, bIsCommaDelimit, typConnection, sFormat)
                ElseIf dtvSubData IsNot Nothing AndAlso dtvSubData.Table.Columns.Contains(sName) Then
                    sDetailLine += AddCSVFieldValue(drvSub, sName, typEventSetup.ImageFormatID, bIsCommaDelimit, typConnection, sFormat)
                Else
                    sDetailLine += " "
                End If
            Next

            Return sDetailLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sDetailLine
    End Function

    ''' <summary>
    ''' Formats one value for a CSV line. POD and POP image fields are replaced by a quoted base64
    ''' image. Other values are handled by the runtime type of the cell: strings and byte arrays are
    ''' quoted, DateTime and other types are written unquoted, and DBNull becomes a single space. In
    ''' quoted text every double quote is doubled and each CR LF pair becomes a space, and tabs
    ''' become spaces only with a comma separator.
    ''' </summary>
    Private Shared Function AddCSVFieldValue(drv As DataRowView, sFieldName As String, lImageFormatID As Long, bCommaDelimited As Boolean, typConnection As IConnectionVars, Optional ByVal sExportFormat As String = "") As String
        Dim sRowText As String = ""

        'Detect the Data type, all the data values are for now treated as strings
        'except for the Pod Image file name field values
        'CSV format does not have 'tags' to associate data with fields like in XML
        'so the values have to sit in the correct sequence
        'so if any field has no value we have to add a space - otherwise all of the following values go into wrong field positions
        Dim sDataType As String = drv(sFieldName).GetType().Name()

        'Note: use the field name in the file nad for now, not the field name as passed in - they are currently not populated in every case

        If (sFieldName.ToLower() = FIELDNAME_PODIMAGEFILENAME.ToLower() Or sFieldName.ToLower() = FIELDNAME_PODREPORT.ToLower() Or sFieldName.ToLower() = FIELDNAME_POPREPORT.ToLower() Or sFieldName.ToLower() = FIELDNAME_PODEITHER.ToLower()) Then
            Dim lPODID As Long = 0
            Dim lPOPID As Long = 0
            Dim lConsignmentID As Long = 0
            ' PODID, POPID and ConsignmentID are optional columns and stay 0 when absent. A
            ' present column that holds DBNull makes CLng raise, which GetCSVDetailLine catches
            ' and logs before returning the line built so far.
            If drv.Row.Table.Columns.Contains("PODID") Then
                lPODID = CLng(drv("PODID"))
            End If
            If drv.Row.Table.Columns.Contains("POPID") Then
                lPOPID = CLng(drv("POPID"))
            End If
            If drv.Row.Table.Columns.Contains("ConsignmentID") Then
                lConsignmentID = CLng(drv("ConsignmentID"))
            End If

            Dim sFileName As String = drv(sFieldName).ToString
            Dim sImage As String = ""

            ' Either-POD mode is on when the client preference NOTIFICATION_USE_EITHER_POD
            ' resolves to the Yes ID, or when the field itself is POD_Either_File. In that mode
            ' any of the three POD names prefers the rendered report when PODID is above zero, and
            ' otherwise falls back to the stored file named in PODImageFileName. Each report or
            ' file call gets a connection cloned from the caller's.
            Dim bUseEitherPOD As Boolean = clsClientPreferences.GetClientPrefDefaultID("NOTIFICATION_USE_EITHER_POD", typConnection) = clsYesNoVar.Yes(typConnection)

            If Not bUseEitherPOD Then bUseEitherPOD = (sFieldName.ToLower = FIELDNAME_PODEITHER.ToLower)
            If bUseEitherPOD AndAlso (sFieldName.ToLower() = FIELDNAME_PODIMAGEFILENAME.ToLower() Or sFieldName.ToLower() = FIELDNAME_PODREPORT.ToLower() Or sFieldName.ToLower() = FIELDNAME_PODEITHER.ToLower()) Then

                'First try to get the POD Report (crystal report)
                If lPODID > 0 Then
                    Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                    sImage = GetPODReportAsBase64String(lPODID, lConsignmentID, lImageFormatID, CType(typClone, clsConnectionVars))
                Else
                    'Try to get the pod file
                    If drv.Row.Table.Columns.Contains(FIELDNAME_PODIMAGEFILENAME) Then
                        If Not String.IsNullOrEmpty(drv(FIELDNAME_PODIMAGEFILENAME).ToString) Then
                            Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                            sFileName = drv(FIELDNAME_PODIMAGEFILENAME).ToString
                            sImage = GetPODImageFileAsBase64String(sFileName, lImageFormatID, CType(typClone, clsConnectionVars))
                        End If
                    End If
                End If
            Else
                ' Outside either-POD mode each field acts on its own. PODImageFileName loads the
                ' stored file only when the cell is non-empty, and PODReport always renders the
                ' report, even with PODID 0. POD_Either_File never reaches this branch, because
                ' naming it turns the mode on.
                If sFieldName.ToLower() = FIELDNAME_PODIMAGEFILENAME.ToLower() Then

                    If Not String.IsNullOrEmpty(sFileName) Then
                        Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                        sImage = GetPODImageFileAsBase64String(sFileName, lImageFormatID, CType(typClone, clsConnectionVars))
                    End If
                End If
                If sFieldName.ToLower() = FIELDNAME_PODREPORT.ToLower() Then
                    Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                    sImage = GetPODReportAsBase64String(lPODID, lConsignmentID, lImageFormatID, typClone)
                End If
            End If

            ' POPReport is handled after the POD branches and is not affected by either-POD mode.
            ' It renders with POPID and ConsignmentID, which are both 0 when their columns are
            ' absent.
            If sFieldName.ToLower() = FIELDNAME_POPREPORT.ToLower() Then
                Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                sImage = GetPOPReportAsBase64String(lPOPID, lConsignmentID, lImageFormatID, typClone)
            End If
            'DL 23 JUNE 2016: base64 data can contain carriage returns??
            sImage = sImage.Replace(Chr(34), Chr(34) + Chr(34)).Replace(vbCrLf, " ")
            'DL 19 OCT 2022: also need to remove tab characters
            If bCommaDelimited Then sImage = sImage.Replace(vbTab, " ")
            ' An image field is always written in quotes. An empty result, such as a missing file,
            ' therefore appears as two quote characters rather than the single space used for
            ' missing ordinary values.
            sRowText = sRowText + Chr(34) + sImage + Chr(34)

        Else

            ' The switch uses the type name of the cell's value, not of its column, so a null cell
            ' of any column type lands in the DBNull case. Types such as Int32 or Decimal fall to
            ' Case Else and are written unquoted through their default ToString.
            Select Case sDataType
                Case "String"
                    Dim sVal As String = drv(sFieldName).ToString

                    'DL 23 JUNE 2016: base64 data can contain carriage returns??
                    sVal = sVal.Replace(Chr(34), Chr(34) + Chr(34)).Replace(vbCrLf, " ")
                    'DL 19 OCT 2022: also need to remove tab characters
                    If bCommaDelimited Then sVal = sVal.Replace(vbTab, " ")
                    ' Example: the value He said "hi" is written as "He said ""hi""". A lone LF or
                    ' CR without its partner is not replaced and stays inside the quotes.
                    sRowText = sRowText + Chr(34) + sVal + Chr(34)
                ' Dates are written unquoted. They use the field's ExportFormat when one is set,
                ' and otherwise day/month/year with a 12-hour time and AM or PM, so a time of
                ' 14:05 ends in 02:05 PM.
                Case "DateTime"
                    If Not String.IsNullOrEmpty(sExportFormat) Then
                        sRowText = Format(drv(sFieldName), sExportFormat)
                    Else
                        sRowText = Format(drv(sFieldName), "dd/MM/yyyy hh:mm tt")
                    End If
                Case "DBNull"
                    sRowText += " " ' data not available
                Case "Byte[]"
                    'Convert image file byte array to base64encoded string to send as part of csv file
                    If Not IsDBNull(drv(sFieldName)) Then
                        ' Binary cells become base64 inside quotes. Base64 output contains no
                        ' quotes, line breaks or tabs, so the replacements that follow leave it
                        ' unchanged.
                        Dim sFile As String = Convert.ToBase64String(DirectCast(drv(sFieldName), Byte()))
                        'DL 23 JUNE 2016: base64 data can contain carriage returns??
                        sFile = sFile.Replace(Chr(34), Chr(34) + Chr(34)).Replace(vbCrLf, " ")
                        'DL 19 OCT 2022: also need to remove tab characters
                        If bCommaDelimited Then sFile = sFile.Replace(vbTab, " ")
                        sRowText = sRowText + Chr(34) + sFile + Chr(34)
                    Else
                        sRowText += " " ' data not available
                    End If
                Case Else
                    sRowText = sRowText + drv(sFieldName).ToString
            End Select

        End If

        Return sRowText
    End Function
#End Region

#Region "XML Functions"
    ''' <summary>
    ''' Create the XML File for the notification
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_XMLFile(typEvent As cls_EventSetup,
                                                      lstFields As List(Of cls_EventFieldSetup),
                                                      lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                      lstData As List(Of DataView),
                                                      typConnection As IConnectionVars) As Boolean

        Try
            ' Writes the XML notification to disk with the same preparation as the CSV file
            ' export: early False for no fields, folder creation, then deletion of an existing
            ' file. The document is built in memory before anything is opened, so a failure to
            ' build it creates no file and returns False.
            If lstFields.Count = 0 Then
                Return False
            End If
            Dim sFileName As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            Dim sFileLocation As String = typEvent.FileLocation
            If Not Directory.Exists(sFileLocation) Then
                Try 'll try to create the folder in case there are multiple folder levels
                    If Directory.CreateDirectory(sFileLocation).Exists = False Then
                        Return False
                    End If
                Catch ex As Exception

                End Try
            End If

            If File.Exists(sFileName) Then 'Try deleting the file first
                Try
                    File.Delete(sFileName)
                Catch ex As Exception
                    Return False
                End Try
            End If

            Return WriteXMLFile(sFileName, typEvent, lstFields, lstAvailableFields, lstData, typConnection)

        Catch ex As UnauthorizedAccessException
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Create the XML MemoryStream for the notification
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_XMLStream(typEvent As cls_EventSetup,
                                                         lstFields As List(Of cls_EventFieldSetup),
                                                         lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                         lstData As List(Of DataView),
                                                         typConnection As IConnectionVars) As MemoryStream
        ' Builds the XML in memory for FTP and API delivery. No folder is created and nothing is
        ' written to disk, and the returned stream is rewound.
        Try
            If lstFields.Count = 0 Then
                Return Nothing
            End If
            Dim sFileName As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            Dim fstStream As MemoryStream = WriteXMLStream(sFileName, typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            fstStream.Position = 0

            Return CType(fstStream, MemoryStream)

        Catch ex As UnauthorizedAccessException
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Used to build the nested xml document 
    ''' using a sorted list of fields which includes indent levels, to track nesting
    ''' </summary>
    ''' <param name="lstOrderedFields"></param>
    ''' <param name="iNode"></param>
    ''' <returns></returns>
    Private Shared Function GetParent(lstOrderedFields As List(Of cls_EventFieldSetup), iNode As Integer) As Integer
        ' Returns the index of the nearest earlier field with a smaller IndentLevel, scanning back
        ' no further than index 1. It returns 0 when none is found, so index 0 acts as the top of
        ' every chain. Example with levels 1,2,3,3,2 at indexes 0 to 4: the parent of 3 is 1, and
        ' the parent of 4 is 0.
        For iParent As Integer = iNode - 1 To 1 Step -1
            If lstOrderedFields(iParent).IndentLevel < lstOrderedFields(iNode).IndentLevel Then
                Return iParent
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Used to build the nested xml document 
    ''' using a sorted list of fields which includes indent levels, to track nesting
    ''' </summary>
    ''' <param name="lstOrderedFields"></param>
    ''' <param name="iNode1"></param>
    ''' <param name="iNode2"></param>
    ''' <returns></returns>
    Private Shared Function GetCommonParent(lstOrderedFields As List(Of cls_EventFieldSetup), iNode1 As Integer, iNode2 As Integer) As Integer

        ' Walks two field indexes up the tree, always moving the deeper one, until they meet.
        ' Example with levels 1,2,3,2,3 at indexes 0 to 4: for indexes 2 and 4 the walk goes 4 to
        ' 3, 2 to 1, 3 to 0 and 1 to 0, and returns 0. The loop ends because GetParent always
        ' reaches 0 in the end.
        While iNode1 <> iNode2
            If lstOrderedFields(iNode1).IndentLevel > lstOrderedFields(iNode2).IndentLevel Then
                iNode1 = GetParent(lstOrderedFields, iNode1)
            Else
                iNode2 = GetParent(lstOrderedFields, iNode2)
            End If
        End While
        Return iNode1
    End Function

    ''' <summary>
    ''' Returns the appropriate data value for the field requested.
    ''' </summary>
    ''' <param name="dtv"></param>
    ''' <param name="drv"></param>
    ''' <param name="sFieldName"></param>
    ''' <param name="typEvent"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Shared Function GetXmlDataValue(dtv As DataView, drv As DataRowView, sFieldName As String, typEvent As cls_EventSetup, typConnection As IConnectionVars, Optional ByVal sExportFormat As String = "") As String
        ' Returns the text for one XML value field. The POD image names produce base64 images with
        ' the same either-POD rules as the CSV path. For other fields the declared column type
        ' decides, unlike the CSV path, which uses the value's runtime type. Byte arrays become
        ' base64, DateTime uses ExportFormat or day/month/year with a 12-hour time, DBNull becomes
        ' an empty string, and anything else is converted to text. Nothing is quoted or escaped
        ' here, because XML text set through InnerText is escaped when the document is saved.
        Dim sDataValue As String = ""
        If (sFieldName.ToLower() = FIELDNAME_PODIMAGEFILENAME.ToLower() Or sFieldName.ToLower() = FIELDNAME_PODREPORT.ToLower() Or sFieldName.ToLower() = FIELDNAME_POPREPORT.ToLower() Or sFieldName.ToLower() = FIELDNAME_PODEITHER.ToLower()) Then
            Dim lPODID As Long = 0
            Dim lPOPID As Long = 0
            Dim lConsignmentID As Long = 0
            If drv.Row.Table.Columns.Contains("PODID") Then
                lPODID = CLng(drv("PODID"))
            End If
            If drv.Row.Table.Columns.Contains("POPID") Then
                lPOPID = CLng(drv("POPID"))
            End If
            If drv.Row.Table.Columns.Contains("ConsignmentID") Then
                lConsignmentID = CLng(drv("ConsignmentID"))
            End If

            Dim sFileName As String = drv(sFieldName).ToString
            Dim sImage As String = ""

            Dim bUseEitherPOD As Boolean = clsClientPreferences.GetClientPrefDefaultID("NOTIFICATION_USE_EITHER_POD", typConnection) = clsYesNoVar.Yes(typConnection)

            If Not bUseEitherPOD Then bUseEitherPOD = (sFieldName.ToLower = FIELDNAME_PODEITHER.ToLower)
            ' Same choice as in AddCSVFieldValue: the report when PODID is above zero, otherwise
            ' the stored file. The file is used only when PODImageFileName exists as a column and
            ' holds a non-empty value.
            If bUseEitherPOD AndAlso (sFieldName.ToLower() = FIELDNAME_PODIMAGEFILENAME.ToLower() OrElse sFieldName.ToLower() = FIELDNAME_PODREPORT.ToLower() OrElse sFieldName.ToLower() = FIELDNAME_PODEITHER.ToLower()) Then
                If lPODID > 0 Then
                    Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                    sImage = GetPODReportAsBase64String(lPODID, lConsignmentID, typEvent.ImageFormatID, typClone)
                Else
                    If drv.Row.Table.Columns.Contains(FIELDNAME_PODIMAGEFILENAME) AndAlso Not drv(FIELDNAME_PODIMAGEFILENAME).ToString() = "" Then
                        Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                        sFileName = drv(FIELDNAME_PODIMAGEFILENAME)
                        sImage = GetPODImageFileAsBase64String(sFileName, typEvent.ImageFormatID, typClone)
                    End If
                End If

            Else
                If sFieldName.ToLower() = FIELDNAME_PODIMAGEFILENAME.ToLower() Then
                    If Not String.IsNullOrEmpty(sFileName) Then
                        Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                        sImage = GetPODImageFileAsBase64String(sFileName, typEvent.ImageFormatID, typClone)
                    End If
                End If
                If sFieldName.ToLower() = FIELDNAME_PODREPORT.ToLower() Then
                    Dim typClone As IConnectionVars = clsCommonFunctions.CloneConnection(typConnection)
                    sImage = GetPODReportAsBase64String(lPODID, lConsignmentID, typEvent.ImageFormatID, typClone)
                End If
            End If
            sDataValue += sImage

        Else

            If dtv.Table.Columns(sFieldName).DataType Is GetType(Byte()) Then
                'Convert image file byte array to base64encoded string to send as part of xml file
                sDataValue = Convert.ToBase64String(drv(sFieldName))
            Else
                If dtv.Table.Columns(sFieldName).DataType Is GetType(DateTime) Then
                    If IsDBNull(drv(sFieldName)) Then
                        sDataValue = ""
                    Else
                        If Not String.IsNullOrEmpty(sExportFormat) Then
                            sDataValue = Format(drv(sFieldName), sExportFormat)
                        Else
                            sDataValue = Format(drv(sFieldName), "dd/MM/yyyy hh:mm tt")
                        End If
                    End If
                Else
                    If IsDBNull(drv(sFieldName)) Then
                        sDataValue = ""
                    Else
                        sDataValue = drv(sFieldName)
                    End If
                End If
            End If

        End If
        Return sDataValue
    End Function

    ''' <summary>
    ''' Adds any attributes that are included with the configured field names for a notification, eg SEQ can be an attribute
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <param name="node"></param>
    ''' <param name="sFieldAttributes"></param>
    Private Shared Sub AddAttributesToNode(xmlDoc As XmlDocument, node As XmlNode, sFieldAttributes As String)

        ' Parses attribute text of the form name=value, separated by single spaces, and appends
        ' each pair to the node with surrounding double quotes trimmed from the value. Example:
        ' SEQ="1" type=main adds SEQ="1" and type="main". Splitting happens on every space and
        ' every equals sign, so note="a b" yields note="a" and drops the second word, and a value
        ' that contains = is skipped.
        If String.IsNullOrEmpty(sFieldAttributes.TrimStart().TrimEnd()) Then
            Exit Sub
        End If

        Dim arrAttributes As String() = sFieldAttributes.Split(Chr(32))

        If Not arrAttributes Is Nothing AndAlso arrAttributes.Length > 0 Then
            For Each sAttribute In arrAttributes
                If sAttribute.Contains("=") Then
                    Dim arrNameValue As String() = sAttribute.Split(Chr(61))
                    If Not arrNameValue Is Nothing AndAlso arrNameValue.Length = 2 Then
                        Dim sName As String = arrNameValue(0)
                        Dim sValue As String = arrNameValue(1).TrimStart(Chr(34)).TrimEnd(Chr(34))

                        Dim attr As XmlAttribute = xmlDoc.CreateAttribute(sName)
                        attr.Value = sValue
                        node.Attributes.Append(attr)

                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds the xml document from fields configured
    ''' and data received
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    Private Shared Function GetXmlDocument(sFileName As String,
                                          typEvent As cls_EventSetup,
                                          lstFields As List(Of cls_EventFieldSetup),
                                          lstAvailableFields As List(Of cls_EventFieldAvailable),
                                          lstData As List(Of DataView),
                                          typConnection As IConnectionVars) As XmlDocument

        Try
            'determine the root name and add the link 
            Dim typRootField = lstFields.FirstOrDefault(Function(x) x.IndentLevel = 0)
            ' The root field needs an ID above zero. Without a saved IndentLevel 0 field nothing
            ' is built, and both the XML and JSON writers report failure.
            If typRootField Is Nothing OrElse typRootField.ID <= 0 Then
                Return Nothing
            End If
            Dim sName As String = typRootField.Alias
            If String.IsNullOrEmpty(sName) AndAlso typRootField.EventFieldID > 0 Then
                Dim typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = typRootField.EventFieldID)
                If typAvailable IsNot Nothing AndAlso typAvailable.ID > 0 Then
                    sName = typAvailable.FieldName
                End If
            End If
            If String.IsNullOrEmpty(sName) Then sName = "root"
            Dim xmlDoc As New XmlDocument()
            Dim lstParent As New List(Of XmlNode)()
            Dim parent As XmlNode = Nothing

            'First we create the root node 
            If sName.StartsWith("[") AndAlso sName.EndsWith("]") Then
                ' Square brackets mark an element name. They are removed together with every
                ' space, so "[Delivery Notes]" becomes the element DeliveryNotes. A root written
                ' without brackets is used as given, so a space in it makes CreateElement raise.
                sName = sName.TrimStart("["c).TrimEnd("]"c).Replace(" ", "")
            End If
            Dim currNode As XmlNode = xmlDoc.CreateElement(sName)
            AddAttributesToNode(xmlDoc, currNode, typRootField.Attributes)

            xmlDoc.AppendChild(currNode)

            ' The level starts at 0, the root's level, so the first field at level 1 pushes the
            ' root as its parent.
            Dim iCurrentLevel As Integer = 0

            'Next create the first collection of child nodes (once only)!
            'assume the first collection of group data in the 1st dataview
            Dim dtvMain As DataView = lstData(0)
            ' dtvSub holds the second view and drvSub the third. Values missing from the main view
            ' are sought in dtvSub first and then in drvSub, both at the current sub-row index.
            Dim dtvSub As DataView = Nothing
            Dim drvSub As DataView = Nothing
            If lstData.Count >= 2 Then
                dtvSub = lstData(1)
            End If
            If lstData.Count >= 3 Then
                drvSub = lstData(2)
            End If

            'Add-sub data into main data if add-sub data has columns that match main data - gap 20169 MC20170309 - gap 20169
            Dim iMainRow As Integer = 0
            ' First pass: finds the merge level. This is the common ancestor index of every
            ' <<Name>> field whose column is missing from the main view but present in the second
            ' or third view. The field list does not depend on the row, so every main row gives
            ' the same result. The loop ends after the first row when a merge level exists, and
            ' the level stays -1 when the sub data supplies no configured field.
            Dim iMergeLevel As Integer = -1
            'Find the common parent (if Any) of all the elements in the main-sub data
            For Each drv As DataRowView In dtvMain
                ' lstOrderedFields leaves out the root and is sorted by OrderPosition. Every index
                ' used by GetParent, GetCommonParent and iMergeLevel refers to this list.
                Dim lstOrderedFields = lstFields.Where(Function(x) x.IndentLevel > 0).OrderBy(Function(x) x.OrderPosition).ToList()
                Dim typField As cls_EventFieldSetup = Nothing
                For iField As Integer = 0 To lstOrderedFields.Count - 1
                    typField = lstOrderedFields(iField)
                    Dim sFieldName = typField.Alias
                    Dim typAvailable As cls_EventFieldAvailable = Nothing
                    If typField.EventFieldID > 0 Then
                        typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = typField.EventFieldID)
                    End If

                    If String.IsNullOrEmpty(sFieldName) AndAlso typField.EventFieldID > 0 AndAlso typAvailable IsNot Nothing AndAlso typAvailable.ID > 0 Then
                        sFieldName = typAvailable.FieldName
                    End If
                    ' Only fields written as <<Name>> take part here. The second pass also treats
                    ' a field linked to an available field as a value, even without the angle
                    ' brackets.
                    If sFieldName.StartsWith("<<") AndAlso sFieldName.EndsWith(">>") Then
                        sFieldName = sFieldName.TrimStart("<"c).TrimEnd(">"c)
                        'Does this field exists in the main data
                        'If not then find the common parent
                        If dtvMain.Table.Columns.Contains(sFieldName) Then
                            Continue For
                        End If
                        If dtvSub IsNot Nothing AndAlso dtvSub.Table.Columns.Contains(sFieldName) Then
                            ' Example: with ordered fields at levels 1,2,3,2,3 and sub-data values
                            ' at indexes 2 and 4, the merge level becomes GetCommonParent(4, 2),
                            ' which is 0. The subtree repeated for each sub row then starts at the
                            ' first field.
                            If iMergeLevel < 0 Then iMergeLevel = iField Else iMergeLevel = GetCommonParent(lstOrderedFields, iField, iMergeLevel)
                        ElseIf drvSub IsNot Nothing AndAlso drvSub.Table.Columns.Contains(sFieldName) Then
                            If iMergeLevel < 0 Then iMergeLevel = iField Else iMergeLevel = GetCommonParent(lstOrderedFields, iField, iMergeLevel)
                        End If

                    End If
                Next

                If iMergeLevel >= 0 Then Exit For

            Next

            Dim bCanMergeData As Boolean = False
            ' iSubRow and bCanMergeData are declared outside the main-row loop. They are not reset
            ' for the next main row, which continues from the last sub row reached.
            Dim iSubRow As Integer = 0
            For Each drv As DataRowView In dtvMain
                'Retrieve the field information in order of orderposition!
                Dim lstOrderedFields = lstFields.Where(Function(x) x.IndentLevel > 0).OrderBy(Function(x) x.OrderPosition).ToList()
                Dim typField As cls_EventFieldSetup = Nothing
                Dim iField As Integer = 0
                ' A While loop is used rather than For because iField is moved back to the merge
                ' level to replay the sub-data subtree.
                While iField <= lstOrderedFields.Count - 1
                    typField = lstOrderedFields(iField)
                    'Start reading sub data once we reach the common parent of the sub data fields
                    If iField = iMergeLevel Then
                        ' Reaching the merge-level field arms the repeat check at the bottom of
                        ' the loop. It stays armed until the walk is about to climb out of that
                        ' subtree.
                        bCanMergeData = True
                    End If
                    'Need to take into consideration the indent level for the current value and the current indent position!
                    If typField.IndentLevel > iCurrentLevel Then 'go to the lower level we need to add the current node to the collection and make it the new parent 
                        ' A deeper field makes the most recently created node the parent for what
                        ' follows and pushes it onto lstParent. Example: [Consignment] at level 1,
                        ' <<Consignment_Number>> at level 2 and [Weight] at level 1 produce a
                        ' Consignment element that holds the number, with a sibling Weight
                        ' element, both under the root.
                        iCurrentLevel = typField.IndentLevel
                        parent = currNode
                        lstParent.Add(currNode)
                    ElseIf typField.IndentLevel < iCurrentLevel Then
                        'go to the upper level we need to remove the node from the list and check the new parent
                        While parent IsNot Nothing AndAlso typField.IndentLevel < iCurrentLevel
                            ' Each pass removes the current parent from lstParent, takes the new
                            ' last entry as the parent and lowers the level by one. A deeper step
                            ' pushes a single parent however far the level jumps. The nesting
                            ' therefore stays in step only when each field is at most one level
                            ' deeper than the field before it.
                            lstParent.Remove(parent)
                            If lstParent.Count > 0 Then
                                parent = lstParent(lstParent.Count - 1)
                            End If
                            iCurrentLevel -= 1
                        End While
                    End If
                    Dim sFieldName = typField.Alias
                    ' ExportFormat and Attributes are checked for Nothing, so unset values become
                    ' empty strings before AddAttributesToNode or the value formatting uses them.
                    Dim sFormat As String = If(typField.ExportFormat Is Nothing, "", typField.ExportFormat)
                    Dim sAttributes As String = If(typField.Attributes Is Nothing, "", typField.Attributes)

                    Dim typAvailable As cls_EventFieldAvailable = Nothing
                    If typField.EventFieldID > 0 Then
                        typAvailable = lstAvailableFields.FirstOrDefault(Function(x) x.ID = typField.EventFieldID)
                    End If

                    If String.IsNullOrEmpty(sFieldName) AndAlso typField.EventFieldID > 0 AndAlso typAvailable IsNot Nothing AndAlso typAvailable.ID > 0 Then
                        sFieldName = typAvailable.FieldName
                    End If

                    ' A value field never creates an element; it sets the text of currNode, the
                    ' element opened most recently. Setting InnerText replaces all children of
                    ' that node, so a value must come before any child elements of the element it
                    ' fills. When no view has the column, the text is set to an empty string.
                    If (sFieldName.StartsWith("<<") AndAlso sFieldName.EndsWith(">>")) OrElse (typAvailable IsNot Nothing AndAlso typAvailable.ID > 0) Then
                        sFieldName = sFieldName.TrimStart("<"c).TrimEnd(">"c)

                        Dim sValue As String = ""
                        ' Lookup order is the main view, then the second view, then the third. A
                        ' name present in the main view always wins, even when a sub view has the
                        ' same column.
                        If dtvMain.Table.Columns.Contains(sFieldName) Then
                            sValue = GetXmlDataValue(dtvMain, drv, sFieldName, typEvent, typConnection, sFormat)
                        ElseIf dtvSub IsNot Nothing AndAlso dtvSub.Count > 0 AndAlso dtvSub.Table.Columns.Contains(sFieldName) Then
                            ' Both the second and third views are read at row iSubRow. Only the
                            ' second view's row count controls how far iSubRow advances.
                            Dim drvxSub As DataRowView = dtvSub(iSubRow)
                            sValue = GetXmlDataValue(dtvSub, drvxSub, sFieldName, typEvent, typConnection, sFormat)
                        ElseIf drvSub IsNot Nothing AndAlso drvSub.Count > 0 AndAlso drvSub.Table.Columns.Contains(sFieldName) Then
                            Dim drvxSub As DataRowView = drvSub(iSubRow)
                            sValue = GetXmlDataValue(drvSub, drvxSub, sFieldName, typEvent, typConnection, sFormat)
                        End If

                        currNode.InnerText = sValue

                    Else

                        If Not String.IsNullOrEmpty(sFieldName) Then
                            ' The literal name "_" creates an element called _ with no attributes.
                            ' Repeated items share that name, and BuildOutputPayload later turns a
                            ' parent that holds only _ children into a JSON array.
                            If sFieldName = "_" Then
                                'add a new node to the parent using the shared name.
                                Dim xmlChildNode As XmlNode = xmlDoc.CreateElement(sFieldName)
                                parent.AppendChild(xmlChildNode)
                                currNode = xmlChildNode
                            Else
                                ' A bracketed name opens a new element under the current parent. A
                                ' name that is neither bracketed, a value nor _ is constant text
                                ' for the current element; for example, a field "GB" one level
                                ' under [Country] writes <Country>GB</Country>.
                                If sFieldName.StartsWith("[") AndAlso sFieldName.EndsWith("]") Then
                                    ' Brackets and spaces are removed as for the root, so "[Line
                                    ' Item]" becomes LineItem. A character that is not legal in an
                                    ' XML name makes CreateElement raise, which ends the whole
                                    ' build through the Catch.
                                    Dim sCleanFieldName As String = sFieldName.TrimStart("["c).TrimEnd("]"c).Replace(" ", "")
                                    Dim xmlNewNode As XmlNode = xmlDoc.CreateElement(sCleanFieldName)
                                    AddAttributesToNode(xmlDoc, xmlNewNode, sAttributes)
                                    parent.AppendChild(xmlNewNode)
                                    currNode = xmlNewNode
                                Else
                                    'add the value here 
                                    currNode.InnerText = sFieldName
                                End If

                            End If
                        End If

                    End If

                    'Check to see if we swap a sub data record for reading
                    iField += 1
                    ' After each field, this checks whether the armed walk is about to leave the
                    ' merged subtree, meaning the next field is shallower than the merge-level
                    ' field. If so and the second view still has rows, iSubRow advances and iField
                    ' jumps back to the merge level. Example: with 3 sub rows the subtree is
                    ' emitted 3 times. If the subtree runs to the end of the list, no later field
                    ' triggers the check, so only the first sub row is used.
                    If bCanMergeData And iField < lstOrderedFields.Count And dtvSub IsNot Nothing AndAlso lstOrderedFields(iField).IndentLevel < lstOrderedFields(iMergeLevel).IndentLevel Then
                        bCanMergeData = False
                        If iSubRow < dtvSub.Count - 1 Then
                            iSubRow += 1
                            iField = iMergeLevel
                        End If
                    End If

                End While
                iMainRow += 1
            Next

            Return xmlDoc
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the xml notification file. 
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Shared Function WriteXMLFile(sFileName As String,
                                         typEvent As cls_EventSetup,
                                         lstFields As List(Of cls_EventFieldSetup),
                                         lstAvailableFields As List(Of cls_EventFieldAvailable),
                                         lstData As List(Of DataView),
                                         typConnection As IConnectionVars) As Boolean
        ' Writes the document through an XmlTextWriter that encodes UTF-8 with a byte-order mark.
        ' When the document could not be built, no file is created and False is returned.
        Try
            Dim xmlDoc As XmlDocument = GetXmlDocument(sFileName, typEvent, lstFields, lstAvailableFields, lstData, typConnection)

            If Not xmlDoc Is Nothing Then
                'write to the file, this can be at any location on the computer
                Using writer As New XmlTextWriter(sFileName, New System.Text.UTF8Encoding(True))
                    xmlDoc.Save(writer)

                    ' The GoTo leaves the Using block, which disposes the writer and closes the
                    ' file before True is returned.
                    GoTo WriteFileComplete
                End Using
            Else
                Return False
            End If
WriteFileComplete:
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes the Xml notification file. 
    ''' Returns a memory stream containing the Xml notification file.
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Shared Function WriteXMLStream(sFileName As String,
                                           typEvent As cls_EventSetup,
                                           lstFields As List(Of cls_EventFieldSetup),
                                           lstAvailableFields As List(Of cls_EventFieldAvailable),
                                           lstData As List(Of DataView),
                                           typConnection As IConnectionVars) As MemoryStream
        Dim fstStream As MemoryStream = Nothing
        Try
            Dim xmlDoc As XmlDocument = GetXmlDocument(sFileName, typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            If Not xmlDoc Is Nothing Then
                fstStream = New MemoryStream
                ' XmlDocument.Save to a stream uses the encoding named in the document's
                ' declaration, or UTF-8 when there is none. The stream is rewound so readers start
                ' at the beginning.
                xmlDoc.Save(fstStream)
                fstStream.Flush()
                fstStream.Position = 0

                Return fstStream
            Else
                Return Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try
    End Function
#End Region

#Region "JSON Functions"
    ''' <summary>
    ''' Create the xml File for the notification and convert
    ''' to JSON format, then save as file
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_JSONFile(typEvent As cls_EventSetup,
                                                      lstFields As List(Of cls_EventFieldSetup),
                                                      lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                      lstData As List(Of DataView),
                                                      typConnection As IConnectionVars) As Boolean

        Try
            ' Writes the JSON notification to disk with the same folder and existing-file handling
            ' as the CSV and XML file exports. The JSON is derived from the XML document, so the
            ' XML field layout defines its shape.
            If lstFields.Count = 0 Then
                Return False
            End If
            Dim sFileName As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            Dim sFileLocation As String = typEvent.FileLocation
            If Not Directory.Exists(sFileLocation) Then
                Try 'll try to create the folder in case there are multiple folder levels
                    If Directory.CreateDirectory(sFileLocation).Exists = False Then
                        Return False
                    End If
                Catch ex As Exception

                End Try
            End If

            If File.Exists(sFileName) Then 'Try deleting the file first
                Try
                    File.Delete(sFileName)
                Catch ex As Exception
                    Return False
                End Try
            End If

            ' The connection is cast to clsConnectionVars for WriteJSONFile. Any other
            ' IConnectionVars implementation raises InvalidCastException, which the general
            ' handler logs before returning False.
            Return WriteJSONFile(sFileName, typEvent, lstFields, lstAvailableFields, lstData, CType(typConnection, clsConnectionVars))

        Catch ex As UnauthorizedAccessException
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False

        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Create the JSON MemoryStream for the notification
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_JSONStream(typEvent As cls_EventSetup,
                                                         lstFields As List(Of cls_EventFieldSetup),
                                                         lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                         lstData As List(Of DataView),
                                                         typConnection As IConnectionVars) As MemoryStream
        Try
            If lstFields.Count = 0 Then
                Return Nothing
            End If
            Dim sFileName As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            Dim fstStream As MemoryStream = WriteJSONStream(sFileName, typEvent, lstFields, lstAvailableFields, lstData, CType(typConnection, clsConnectionVars))
            ' A document that could not be built gives Nothing, which GetExportStream passes on.
            ' Otherwise the stream is rewound.
            If Not fstStream Is Nothing Then fstStream.Position = 0

            Return CType(fstStream, MemoryStream)

        Catch ex As UnauthorizedAccessException
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the json notification file. Uses xml document as starting point
    ''' then converts to json format
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <returns></returns>
    Private Shared Function WriteJSONFile(sFileName As String,
                                         typEvent As cls_EventSetup,
                                         lstFields As List(Of cls_EventFieldSetup),
                                         lstAvailableFields As List(Of cls_EventFieldAvailable),
                                         lstData As List(Of DataView),
                                         typConnection As clsConnectionVars) As Boolean

        Try
            Dim xmlDoc As XmlDocument = GetXmlDocument(sFileName, typEvent, lstFields, lstAvailableFields, lstData, typConnection)
            If xmlDoc Is Nothing Then
                Return False
            End If

            ' The JSON is serialised with indentation and written as UTF-8 without a byte-order
            ' mark, unlike the XML file, which carries one.
            Dim sJson As String = JsonConvert.SerializeObject(BuildOutputPayload(xmlDoc), Newtonsoft.Json.Formatting.Indented)
            File.WriteAllText(sFileName, sJson, New UTF8Encoding(False))
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the json notification file to memory stream.
    ''' First creates an xml document using existing function
    ''' then converts to json format
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <returns></returns>
    Private Shared Function WriteJSONStream(sFileName As String,
                                            typEvent As cls_EventSetup,
                                            lstFields As List(Of cls_EventFieldSetup),
                                            lstAvailableFields As List(Of cls_EventFieldAvailable),
                                            lstData As List(Of DataView),
                                            typConnection As clsConnectionVars) As MemoryStream
        Try
            Dim xmlDoc As XmlDocument = GetXmlDocument(sFileName, typEvent, lstFields, lstAvailableFields, lstData, typConnection)

            If xmlDoc Is Nothing Then
                Return Nothing
            End If

            Dim sJson As String = JsonConvert.SerializeObject(BuildOutputPayload(xmlDoc), Newtonsoft.Json.Formatting.Indented)

            If String.IsNullOrEmpty(sJson) Then
                Return Nothing
            Else
                ' Encoding.UTF8.GetBytes returns the bytes without a preamble, so the stream
                ' starts with the first JSON character, and the new MemoryStream is at position 0.
                Return New MemoryStream(Encoding.UTF8.GetBytes(sJson))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convert XmlDatadocument to JObject then remove the __ outside element
    ''' so that array denormalization doesn't get e.g. List-Of-List-Of-Child hybrid results
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <returns></returns>
    Private Shared Function BuildOutputPayload(xmlDoc As XmlDocument) As JToken
        ' SerializeXmlNode puts the root element name in as the single top-level property, and
        ' every text value comes out as a JSON string. A root named __ is peeled off so that its
        ' content becomes the payload. Example: a root __ containing Items gives {"Items": ...}
        ' instead of {"__": {"Items": ...}}.
        Dim jsonObj As JObject = JsonConvert.DeserializeObject(Of JObject)(JsonConvert.SerializeXmlNode(xmlDoc, Newtonsoft.Json.Formatting.Indented))
        Dim payload As JToken

        If Not jsonObj Is Nothing AndAlso jsonObj.ContainsKey("__") Then
            payload = jsonObj.Item("__")
        Else
            payload = jsonObj
        End If

        'Converts nested elements (Child, Child) into real arrays
        Return DenormalizeArraysForOutput(payload)
    End Function
    ''' <summary>
    ''' Get rid of weird single object within single object name "_", while preserving arrays 
    ''' This function fixes a weird thing where SerializeXmlNode is forced to create an
    ''' object containing just a single _ element in cases of repeating elements, then make
    ''' that single _ element an array so that it will serialize to [ { } ] - the object containing
    ''' just the selected (child objects, basically) is removed from xtraoutput
    ''' </summary>
    Private Shared Function DenormalizeArraysForOutput(token As JToken) As JToken
        ' Rebuilds the token tree bottom-up. An object whose only property is _ is replaced by an
        ' array: several <_> siblings already serialise to an array and are returned as that
        ' array, while a single <_> object is wrapped in a one-element array. Example: Items
        ' holding two _ elements serialises as {"_": [{...},{...}]} and comes out as
        ' [{...},{...}], and with one _ it comes out as [{...}]. Other objects keep their
        ' properties, and leaf values are deep-cloned, so the result shares no tokens with the
        ' input.
        If token Is Nothing Then Return Nothing

        Select Case token.Type

            Case JTokenType.Object
                Dim obj As JObject = DirectCast(token, JObject)
                Dim props = obj.Properties().ToList()

                'Detect underscore-only container
                If props.Count = 1 AndAlso props(0).Name = "_" Then
                    Dim normalized = DenormalizeArraysForOutput(props(0).Value)

                    Select Case normalized.Type
                        Case JTokenType.Array
                            Return normalized       'if multiple of same element then just serialize correctly as json array, without single object name "_"
                        Case Else
                            Return New JArray(normalized) 'if single only then make it into a single-element array
                    End Select
                End If

                'Normal object processing
                Dim newObj As New JObject()
                For Each prop As JProperty In props
                    newObj(prop.Name) = DenormalizeArraysForOutput(prop.Value)
                Next
                Return newObj

            Case JTokenType.Array
                Dim arr As JArray = DirectCast(token, JArray)
                Dim newArr As New JArray()
                For Each child As JToken In arr
                    newArr.Add(DenormalizeArraysForOutput(child))
                Next
                Return newArr

            Case Else
                Return token.DeepClone()
        End Select
    End Function


#End Region

#Region "Pdf File and PdfReports"
    ''' <summary>
    ''' Get a pod image file as a base64 string
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetPODImageFileAsBase64String(sFileName As String, lImageFormatID As Long, typConnection As clsConnectionVars) As String
        ' Loads a stored POD file from the POD_IMAGE_LOCATION folder with the DevExpress PDF
        ' processor and returns it as base64. When the image format ID is the PDF entry, the whole
        ' document is saved again unchanged. Any other ID, including 0 for an unset format,
        ' renders page 1 as a bitmap whose longest edge is 1000 pixels and saves it in the
        ' matching image format. A missing file returns an empty string, and any failure is logged
        ' and also returns an empty string.
        Try
            Dim sImageFilePath As String = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION").TextField1

            If Not sImageFilePath.EndsWith("\") Then sImageFilePath &= "\"

            ' If sFileName is itself a rooted path, Path.Combine returns it unchanged and the
            ' parameter folder is ignored.
            Dim sPDFFileName As String = System.IO.Path.Combine(sImageFilePath, sFileName)

            If Not File.Exists(sPDFFileName) Then
                Return ""
            End If

            Dim bIsPDF As Boolean = (lImageFormatID > 0 AndAlso lImageFormatID = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", EImageFormat.PDF))
            Using px = New DevExpress.Pdf.PdfDocumentProcessor()
                px.LoadDocument(sPDFFileName)
                If bIsPDF Then
                    Using ms As MemoryStream = New MemoryStream()
                        px.SaveDocument(ms)
                        Return Convert.ToBase64String(ms.ToArray())
                    End Using
                Else
                    Using bmp As Bitmap = px.CreateBitmap(1, 1000)
                        Dim imgfmt As System.Drawing.Imaging.ImageFormat = clsCommonFunctions.GetImagingFormat(lImageFormatID, typConnection)
                        Using ms As MemoryStream = New MemoryStream()
                            bmp.Save(ms, imgfmt)
                            Return Convert.ToBase64String(ms.ToArray())
                        End Using
                    End Using
                End If

            End Using

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Stream variant of the same loading. For PDF the document is saved into strResult, and the
    ''' five listed image formats render page 1 at 1000 pixels on the longest edge. Any other format
    ''' writes nothing but still returns True. The path is joined by plain concatenation, so
    ''' sFileName is always treated as relative to POD_IMAGE_LOCATION. A missing file gives False
    ''' without logging.
    ''' </summary>
    Public Shared Function AddPODImageFileToFileStream(sFileName As String, eFormat As EImageFormat, strResult As MemoryStream, typConnection As IConnectionVars) As Boolean
        Dim ms As MemoryStream = New MemoryStream()

        Try
            Dim sImageFilePath As String = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION").TextField1
            If Not sImageFilePath.EndsWith("\") Then sImageFilePath &= "\"
            sFileName = sImageFilePath & sFileName

            If Not File.Exists(sFileName) Then
                Return False
            End If

            Using px = New DevExpress.Pdf.PdfDocumentProcessor()
                px.LoadDocument(sFileName)
                If eFormat = EImageFormat.PDF Then
                    px.SaveDocument(strResult)
                Else
                    Select Case eFormat
                        Case EImageFormat.JPG, EImageFormat.GIF, EImageFormat.PNG, EImageFormat.BMP, EImageFormat.TIF
                            Dim imgfmt As System.Drawing.Imaging.ImageFormat = clsCommonFunctions.GetImagingFormatFromFormat(eFormat, typConnection)
                            Using bmp As Bitmap = px.CreateBitmap(1, 1000)
                                bmp.Save(strResult, imgfmt)
                            End Using
                    End Select
                End If
            End Using

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Finally
            If Not ms Is Nothing Then
                ms.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Get a pod report as a base64 string
    ''' </summary>
    ''' <param name="lPODID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetPODReportAsBase64String(lPODID As Long, lConsignmentID As Long, lImageFormatID As Long, typConnection As IConnectionVars) As String
        ' Renders the consignment POD report through clsLANTAVIAForms into a memory stream and
        ' returns its bytes as base64. A positive image format ID other than PDF selects
        ' image-stream output in that format; 0 or the PDF ID selects plain stream output. The
        ' report criteria carry only ConsignmentID. Errors are logged and give an empty string,
        ' and the report object and the stream are disposed in every case.
        Dim ImageReport As clsLANTAVIAForms = Nothing
        Dim ms As MemoryStream = New MemoryStream()
        Dim sImage As String = ""
        Try
            'FL 20200331 gap 20312 for PDF use new crystal pdf report class (with jpg option, for pdf only it can just use the crystal option format filetype)
            If lImageFormatID > 0 AndAlso Not lImageFormatID = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", EImageFormat.PDF) Then
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTEPODPDFREPORT, enumLANTAVIAFormsOutputDestination.ImageStream)
                ImageReport.ImageFormatID = lImageFormatID
            Else
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTEPODPDFREPORT, enumLANTAVIAFormsOutputDestination.Stream)
            End If


            ImageReport.ReportFilename = ""
            ImageReport.ReportStream = ms
            ImageReport.Criteria("ConsignmentID") = lConsignmentID
            ImageReport.Print()

            ' ReportStream is read back after Print rather than using ms directly, so whichever
            ' stream the report object holds after printing is the one encoded. ToArray copies the
            ' whole buffer regardless of the stream's position.
            If Not ImageReport.ReportStream Is Nothing Then
                sImage = Convert.ToBase64String(ImageReport.ReportStream.ToArray())
            End If

            Return sImage

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return ""
        Finally
            If Not ImageReport Is Nothing Then
                ImageReport.Dispose()
            End If

            If Not ms Is Nothing Then
                ms.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Renders the consignment POD report straight into the caller's stream. The format enum is
    ''' converted to its parameter ID only for non-PDF output. True means Print completed without
    ''' raising, not that any bytes were written.
    ''' </summary>
    Public Shared Function AddPODReportToFileStream(lPODID As Long, lConsignmentID As Long, eFormat As EImageFormat, strResult As MemoryStream, typConnection As IConnectionVars) As Boolean
        Dim ImageReport As clsLANTAVIAForms = Nothing
        Try
            If Not eFormat = EImageFormat.PDF Then
                Dim lFormatID As Long = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", eFormat)
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTEPODPDFREPORT, enumLANTAVIAFormsOutputDestination.ImageStream)
                ImageReport.ImageFormatID = lFormatID
            Else
                'FL 20200331 gap 20312 for PDF use new crystal pdf report class (with jpg option, for pdf only it can just use the crystal option format filetype)
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTEPODPDFREPORT, enumLANTAVIAFormsOutputDestination.Stream)
            End If

            ImageReport.ReportFilename = ""
            ImageReport.ReportStream = strResult
            ImageReport.Criteria("ConsignmentID") = lConsignmentID
            ImageReport.Print()

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Finally
            If Not ImageReport Is Nothing Then
                ImageReport.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Get a pop report as a base64 string
    ''' </summary>
    ''' <param name="lPOPID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetPOPReportAsBase64String(lPOPID As Long, lConsignmentID As Long, lImageFormatID As Long, typConnection As IConnectionVars) As String
        ' Same flow as the POD report, applied to the POP report, with both POPID and
        ' ConsignmentID passed as criteria.
        Dim ImageReport As clsLANTAVIAForms = Nothing
        Dim ms As MemoryStream = New MemoryStream()
        Dim sImage As String = ""
        Try
            If lImageFormatID > 0 AndAlso Not lImageFormatID = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", EImageFormat.PDF) Then
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTPOPREPORT, enumLANTAVIAFormsOutputDestination.ImageStream)
                ImageReport.ImageFormatID = lImageFormatID
            Else
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTPOPREPORT, enumLANTAVIAFormsOutputDestination.Stream)
            End If

            ImageReport.ReportFilename = ""
            ImageReport.ReportStream = ms
            ImageReport.Criteria("POPID") = lPOPID
            ImageReport.Criteria("ConsignmentID") = lConsignmentID
            ImageReport.Print()

            If Not ImageReport.ReportStream Is Nothing Then
                sImage = Convert.ToBase64String(ImageReport.ReportStream.ToArray())
            End If
            Return sImage

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return ""
        Finally
            If Not ImageReport Is Nothing Then
                ImageReport.Dispose()
            End If

            If Not ms Is Nothing Then
                ms.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stream variant of the POP report. It writes into the caller's stream with POPID and
    ''' ConsignmentID as criteria and returns True whenever Print does not raise.
    ''' </summary>
    Public Shared Function AddPOPReportToFileStream(lPOPID As Long, lConsignmentID As Long, eFormat As EImageFormat, strResult As MemoryStream, typConnection As IConnectionVars) As Boolean
        Dim ImageReport As clsLANTAVIAForms = Nothing

        Try
            If Not eFormat = EImageFormat.PDF Then
                Dim lFormatID As Long = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", eFormat)
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTPOPREPORT, enumLANTAVIAFormsOutputDestination.ImageStream)
                ImageReport.ImageFormatID = lFormatID
            Else
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTPOPREPORT, enumLANTAVIAFormsOutputDestination.Stream)
            End If

            ImageReport.ReportFilename = ""
            ImageReport.ReportStream = strResult
            ImageReport.Criteria("POPID") = lPOPID
            ImageReport.Criteria("ConsignmentID") = lConsignmentID
            ImageReport.Print()

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Finally
            If Not ImageReport Is Nothing Then
                ImageReport.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Renders the consignment print report for lConsignmentID into the caller's stream. The image
    ''' export methods pass the data row's ID column as the consignment ID.
    ''' </summary>
    Public Shared Function AddConsignmentToFileStream(lConsignmentID As Long, eFormat As EImageFormat, strResult As MemoryStream, typConnection As IConnectionVars) As Boolean
        Dim ImageReport As clsLANTAVIAForms = Nothing

        Try
            If Not eFormat = EImageFormat.PDF Then
                Dim lFormatID As Long = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", eFormat)
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTREPORT, enumLANTAVIAFormsOutputDestination.ImageStream)
                ImageReport.ImageFormatID = lFormatID
            Else
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTREPORT, enumLANTAVIAFormsOutputDestination.Stream)
            End If

            ImageReport.ReportFilename = ""
            ImageReport.ReportStream = strResult
            ImageReport.Criteria("ConsignmentID") = lConsignmentID
            ImageReport.Print()

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Finally
            If Not ImageReport Is Nothing Then
                ImageReport.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same as AddConsignmentToFileStream, but renders the consignment label report.
    ''' </summary>
    Public Shared Function AddConsignmentLabelToFileStream(lConsignmentID As Long, eFormat As EImageFormat, strResult As MemoryStream, typConnection As IConnectionVars) As Boolean
        Dim ImageReport As clsLANTAVIAForms = Nothing

        Try
            If Not eFormat = EImageFormat.PDF Then
                Dim lFormatID As Long = clsParamVar.GetID(typConnection, "IMAGE_FORMAT", eFormat)
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTREPORTLABEL, enumLANTAVIAFormsOutputDestination.ImageStream)
                ImageReport.ImageFormatID = lFormatID
            Else
                ImageReport = New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.CONSIGNMENTREPORTLABEL, enumLANTAVIAFormsOutputDestination.Stream)
            End If

            ImageReport.ReportFilename = ""
            ImageReport.ReportStream = strResult
            ImageReport.Criteria("ConsignmentID") = lConsignmentID
            ImageReport.Print()

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        Finally
            If Not ImageReport Is Nothing Then
                ImageReport.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "FTP Upload fuctions"
    ''' <summary>
    ''' If notification is delivered via ftp then a memory stream is used to create the notification file
    ''' rather than the file being immediately saved as a file and then uploaded to the ftp server
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields">List of fields</param>
    ''' <param name="lstAvailableFields">List of available fields</param>
    ''' <param name="lstData">List of dataview data</param>
    ''' <param name="typConnection">db connection object, loglevel etc</param>
    ''' <returns>True if every file was uploaded</returns>
    Public Shared Function ExportNotification_FTP(typEvent As cls_EventSetup,
                                                      lstFields As List(Of cls_EventFieldSetup),
                                                      lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                      lstData As List(Of DataView),
                                                      typConnection As clsConnectionVars,
                                                      typNotification As cls_Notification,
                                                      lstErrors As List(Of String),
                                                  enumExportType As LANTAVIA.Enums.EnumEmailAndExportType,
                                                  bUseSFTP As Boolean) As Boolean
        ' Uploads one file per image source field and returns True only when every upload
        ' succeeded. VB And evaluates both sides, so a failed upload does not stop the remaining
        ' ones. The list is built from the event's DataTypeID, while each single upload picks its
        ' export format from the notification's data type.
        Dim bRet As Boolean
        Dim bSingleNotificationDeliveryResult As Boolean
        Dim lstFilesList As List(Of String) = GetImageSourceFieldList(CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEvent.DataTypeID), eNotificationDataType), typEvent, lstFields, lstAvailableFields, lstData, typConnection)
        bRet = True
        For Each sImageSourceField As String In lstFilesList
            bSingleNotificationDeliveryResult = ExportNotification_FTP_Single(typEvent, lstFields, lstAvailableFields, lstData, typConnection, typNotification, lstErrors, enumExportType, bUseSFTP, sImageSourceField)
            bRet = bRet And bSingleNotificationDeliveryResult
        Next
        Return bRet
    End Function

    ''' <summary>
    ''' If notification is delivered via ftp then a memory stream is used to create the notification file
    ''' rather than the file being immediately saved as a file and then uploaded to the ftp server
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields">List of fields</param>
    ''' <param name="lstAvailableFields">List of available fields</param>
    ''' <param name="lstData">List of dataview data</param>
    ''' <param name="typConnection">db connection object, loglevel etc</param>
    ''' <returns>True if the file was uploaded</returns>
    Public Shared Function ExportNotification_FTP_Single(typEvent As cls_EventSetup,
                                                      lstFields As List(Of cls_EventFieldSetup),
                                                      lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                      lstData As List(Of DataView),
                                                      typConnection As clsConnectionVars,
                                                      typNotification As cls_Notification,
                                                      lstErrors As List(Of String),
                                                  enumExportType As LANTAVIA.Enums.EnumEmailAndExportType,
                                                  bUseSFTP As Boolean,
                                                  sImageSourceField As String) As Boolean

        ' Builds and uploads one notification file. The name comes from GetNotificationFileName,
        ' including any image source suffix, and the bytes come from GetExportStream. The text
        ' kept for failure logs comes from GetCleanRequestData. The upload goes through the SFTP
        ' or FTP helper, each of which logs its own outcome and returns False rather than raising.
        Dim sFilename As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection, sImageSourceField)
        If String.IsNullOrWhiteSpace(sFilename) Then
            Dim ex As New Exception("Filename not specified for ftp task")
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End If

        ' The format comes from typNotification.NotificationDataTypeID, which can differ from the
        ' event's DataTypeID used to build the image source list.
        Dim msData As MemoryStream = GetExportStream(CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typNotification.NotificationDataTypeID), eNotificationDataType),
                                                     typEvent, lstFields, lstAvailableFields, lstData, typConnection, lstErrors, sImageSourceField)
        If msData Is Nothing Then
            typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"No export data to upload to {typEvent.Url}")
            Return False
        End If

        Dim sJsonRequest As String = GetCleanRequestData(msData, sFilename)

        'Retry parameters
        Dim iAttempt As Integer = 0
        ' With iMaxAttempts at 1 the loop makes a single attempt. The 3000 ms delay and its
        ' doubling after a WebException only take effect if the limit is raised.
        Dim iMaxAttempts As Integer = 1
        Dim iRetryDelayMs As Integer = 3000
        Dim bUploadSucceeds As Boolean = False

        While iAttempt < iMaxAttempts
            iAttempt += 1
            Try
                'Rewind the stream before upload
                msData.Position = 0

                ' GetCleanRequestData read the stream to its end, which is why the stream is
                ' rewound before each attempt.
                If bUseSFTP Then
                    bUploadSucceeds = UploadViaSFTP(typEvent, msData, sFilename, sJsonRequest, enumExportType, typNotification, typConnection, iAttempt)
                Else
                    bUploadSucceeds = UploadViaFTP(typEvent, msData, sFilename, sJsonRequest, enumExportType, typNotification, typConnection, iAttempt)
                End If
                If bUploadSucceeds Then Exit While

            Catch ex As WebException
                ' Both upload helpers catch every exception themselves, so this handler only sees
                ' a WebException raised outside them. It logs the FTP status when the response is
                ' an FtpWebResponse, and HTTP 500 otherwise.
                Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                Dim sDescription As String = If(response IsNot Nothing, response.StatusDescription, ex.Message)
                Dim sDetail As String = $"FTP upload failed on attempt {iAttempt}: {sDescription}"

                clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, If(response IsNot Nothing, response.StatusCode, HttpStatusCode.InternalServerError), sJsonRequest, If(response IsNot Nothing, response.StatusDescription, ""), sDetail, typConnection)

                Threading.Thread.Sleep(iRetryDelayMs)
                iRetryDelayMs *= 2
            End Try
        End While

        If Not bUploadSucceeds Then
            typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"Error uploading to {typEvent.Url} with data: {sJsonRequest}")
        End If

        Return bUploadSucceeds

    End Function

    ''' <summary>
    ''' Produces the text stored in failure logs from the export stream without closing it. For
    ''' .json names, a top-level array has each object's AttachmentBytes replaced by a placeholder
    ''' and is serialised again without indentation. If the JSON is not an array, JArray.Parse
    ''' raises and the raw text is kept with CR, LF and double spaces removed. For .csv names the
    ''' text is trimmed and cut to 2000 characters plus a marker; other names are only trimmed. Both
    ''' extensions are matched case-insensitively.
    ''' </summary>
    Private Shared Function GetCleanRequestData(ms As MemoryStream, sFilename As String) As String
        ms.Position = 0

        ' Byte-order-mark detection is on, so a UTF-16 CSV written with a byte-order mark is
        ' decoded correctly. leaveOpen keeps the stream usable for the upload that follows.
        Using reader As New StreamReader(ms, Encoding.UTF8, True, 1024, True)
            Dim sRaw As String = reader.ReadToEnd()

            If sFilename.EndsWith(".json", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Dim jsonArray As JArray = JArray.Parse(sRaw)
                    For Each obj As JObject In jsonArray.OfType(Of JObject)()
                        If obj.ContainsKey("AttachmentBytes") Then
                            obj("AttachmentBytes") = "Data removed as too large to log"
                        End If
                    Next
                    Return JsonConvert.SerializeObject(jsonArray, Newtonsoft.Json.Formatting.None)
                Catch ex As JsonReaderException
                    ' Example: an indented object spread over several lines collapses onto one
                    ' line once CR, LF and each pair of spaces are removed. A run of three spaces
                    ' leaves one, and single spaces inside values survive.
                    Return sRaw.Replace(vbCr, "").Replace(vbLf, "").Replace("  ", "")
                End Try

            ElseIf sFilename.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then
                sRaw = sRaw.Trim()
                If sRaw.Length > 2000 Then
                    sRaw = sRaw.Substring(0, 2000) & "... [truncated]"
                End If
                Return sRaw

            Else
                Return sRaw.Trim()
            End If
        End Using
    End Function

    ''' <summary>
    ''' Uploads the stream over SFTP with private-key authentication and a pinned host key. The URL
    ''' supplies the host, the port and the target folder. The key, its optional passphrase and the
    ''' expected fingerprint come from the event. The file name is suffixed until no remote file has
    ''' it, success and failure are both logged against the notification, and every exception
    ''' becomes False.
    ''' </summary>
    Public Shared Function UploadViaSFTP(typEvent As cls_EventSetup,
                                          stream As Stream,
                                          sFileName As String,
                                          jsonRequest As String,
                                          enumExportType As EnumEmailAndExportType,
                                          typNotification As cls_Notification,
                                          typConnection As clsConnectionVars,
                                          attempt As Integer) As Boolean
        Try
            Dim sFtpUrl As String = typEvent.Url
            ' The sftp scheme is added when missing so that Uri can parse a value given as a bare
            ' host and folder. The scheme test ignores case.
            If Not sFtpUrl.StartsWith("sftp://", StringComparison.OrdinalIgnoreCase) Then
                sFtpUrl = "sftp://" & sFtpUrl
            End If

            Dim sftpUri = New Uri(sFtpUrl)

            'Decrypt the SFTP private key before using
            gEncryption.Decrypt(typEvent.SFTPPrivateKey)
            gEncryption.Decrypt(typEvent.SFTPPrivateKeyPassphrase)
            gEncryption.Decrypt(typEvent.SFTPServerFingerprint)

            ' Username, private key and server fingerprint are required. A missing one raises
            ' InvalidOperationException, which the handler below logs as a failed attempt.
            If String.IsNullOrWhiteSpace(typEvent.UserName) Then
                Throw New InvalidOperationException("SFTP username is required.")
            End If

            If String.IsNullOrWhiteSpace(typEvent.SFTPPrivateKey) Then
                Throw New InvalidOperationException("SFTP private key is required.")
            End If

            If String.IsNullOrWhiteSpace(typEvent.SFTPServerFingerprint) Then
                Throw New InvalidOperationException("SFTP server fingerprint is required.")
            End If

            Dim expectedFingerprint As String = typEvent.SFTPServerFingerprint.Trim()

            ' The private key text is read from a read-only in-memory UTF-8 stream rather than
            ' from a file. A passphrase is used only when one is set.
            Using privateKeyStream As New MemoryStream(Encoding.UTF8.GetBytes(typEvent.SFTPPrivateKey), False)
                Dim keyFile As PrivateKeyFile
                If String.IsNullOrWhiteSpace(typEvent.SFTPPrivateKeyPassphrase) Then
                    keyFile = New PrivateKeyFile(privateKeyStream)
                Else
                    keyFile = New PrivateKeyFile(privateKeyStream, typEvent.SFTPPrivateKeyPassphrase)
                End If

                Dim authMethod As New PrivateKeyAuthenticationMethod(typEvent.UserName, keyFile)
                ' Uri has no default port for an sftp URL, so a URL without a port counts as using
                ' its default and port 22 is used. An explicit port in the URL is used as given.
                Dim port As Integer = If(sftpUri.IsDefaultPort, 22, sftpUri.Port)
                Dim connInfo As New ConnectionInfo(sftpUri.Host, port, typEvent.UserName, authMethod)

                Using sftp As New SftpClient(connInfo)
                    AddHandler sftp.HostKeyReceived, Sub(sender, eobj)
                                                         Dim raw = eobj.HostKey
                                                         Dim expected As String = expectedFingerprint

                                                         'Normalize expected fingerprint input
                                                         Dim cleanedExpected As String = expected.Replace(" ", "").Trim()
                                                         ' The expected fingerprint can be given in three
                                                         ' forms. Spaces are removed, and an optional SHA256:
                                                         ' prefix and trailing = padding are dropped before
                                                         ' comparing with the base64 SHA-256 of the raw host
                                                         ' key, which is also stripped of padding. Otherwise
                                                         ' the value is compared in lower case with the
                                                         ' server's FingerPrint bytes written as
                                                         ' colon-separated hex or as plain hex.
                                                         Dim strippedExpected As String = cleanedExpected
                                                         If strippedExpected.StartsWith("SHA256:", StringComparison.OrdinalIgnoreCase) Then
                                                             strippedExpected = strippedExpected.Substring("SHA256:".Length)
                                                         End If
                                                         ' Example: an expected value of SHA256:abc= and a
                                                         ' computed hash of abc both reduce to abc and match.
                                                         ' The base64 comparison is case-sensitive, while
                                                         ' both hex forms are compared in lower case.
                                                         Dim targetSha256 = strippedExpected.TrimEnd("="c)

                                                         'Compute actual fingerprints
                                                         Dim sSha256 As String
                                                         Using hasher = System.Security.Cryptography.SHA256.Create()
                                                             sSha256 = Convert.ToBase64String(hasher.ComputeHash(raw))
                                                         End Using

                                                         Dim targetBase64 = sSha256.TrimEnd("="c)

                                                         Dim md5Hex As String = BitConverter.ToString(eobj.FingerPrint).Replace("-", ":").ToLowerInvariant()
                                                         Dim sha1Hex As String = BitConverter.ToString(eobj.FingerPrint).Replace("-", "").ToLowerInvariant()
                                                         Dim expectedLower = cleanedExpected.ToLowerInvariant()

                                                         Dim bMatch As Boolean = (targetSha256 = targetBase64) OrElse
                                                                                 (expectedLower = md5Hex) OrElse
                                                                                 (expectedLower = sha1Hex)
                                                         ' On a mismatch CanTrust is False, which refuses the
                                                         ' host key. An exception is then raised that names
                                                         ' the expected fingerprint and the computed
                                                         ' MD5-labelled and SHA-256 values.
                                                         eobj.CanTrust = bMatch

                                                         If Not bMatch Then
                                                             Throw New SshConnectionException(
                                                                    $"Host key mismatch. Expected '{expectedFingerprint}', " &
                                                                    $"Received MD5: {md5Hex}, SHA256: SHA256:{sSha256}")
                                                         End If
                                                     End Sub

                    sftp.Connect()

                    If Not sftp.IsConnected Then
                        Throw New Exception("SFTP client failed to connect.")
                    End If

                    Dim iCounter As Integer = 0
                    Dim sExtension As String = Path.GetExtension(sFileName)
                    Dim sBase As String = Path.GetFileNameWithoutExtension(sFileName)
                    ' The URL path, unescaped so that %20 becomes a space, is the remote folder.
                    ' An empty path means the server root.
                    Dim baseFolder As String = Uri.UnescapeDataString(sftpUri.AbsolutePath)
                    If String.IsNullOrWhiteSpace(baseFolder) Then baseFolder = "/"

                    Dim targetPath As String = BuildTargetPath(baseFolder, sFileName)
                    ' Example: when report.csv already exists, the next candidates are
                    ' report_1.csv, report_2.csv and so on until one is free. The base name and
                    ' extension come from the local file name.
                    While sftp.Exists(targetPath)
                        iCounter += 1
                        targetPath = BuildTargetPath(baseFolder, $"{sBase}_{iCounter}{sExtension}")
                    End While

                    stream.Position = 0
                    ' The overwrite flag is true, so a file created on the server between the
                    ' existence check and this call is replaced.
                    sftp.UploadFile(stream, targetPath, True)
                    sftp.Disconnect()
                End Using
            End Using

            ' 226 is the FTP reply code for a completed transfer and is reused as the status for
            ' SFTP success. The request body is not logged.
            clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, 226, "[FTP request data omitted]", "SFTP Upload succeeded", $"SFTP upload attempt {attempt} succeeded", typConnection)
            Return True

        Catch ex As Exception
            clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, 0, "[FTP request data omitted]", "SFTP Upload failed", $"SFTP upload attempt {attempt} failed: {ex.Message}", typConnection)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads the stream with FluentFTP using the event's user name and password, optionally with
    ''' explicit FTPS and always in PASVEX mode. As with SFTP, an existing remote name is avoided by
    ''' adding _1, _2 and so on, and every exception is logged and turned into False. A status other
    ''' than Success is logged with that status and gives False.
    ''' </summary>
    Private Shared Function UploadViaFTP(typEvent As cls_EventSetup,
                                          stream As Stream,
                                          sFileName As String,
                                          jsonRequest As String,
                                          enumExportType As EnumEmailAndExportType,
                                          typNotification As cls_Notification,
                                          typConnection As clsConnectionVars,
                                          attempt As Integer) As Boolean
        Try
            Dim sFtpUrl As String = typEvent.Url
            If Not sFtpUrl.StartsWith("ftp://") AndAlso Not sFtpUrl.StartsWith("sftp://") Then
                sFtpUrl = "ftp://" & sFtpUrl
            End If

            Dim ftpUri = New Uri(sFtpUrl)
            ' The remote folder is the URL's path. BuildTargetPath appends the file name with
            ' exactly one slash between them.
            Dim sTargetPath As String = BuildTargetPath(ftpUri.AbsolutePath, sFileName)
            gEncryption.Decrypt(typEvent.Password)

            Using client As New FtpClient(ftpUri.Host, typEvent.UserName, typEvent.Password)

                ' Uri reports the scheme's default port when none is written, so for an ftp URL
                ' this is 21 unless an explicit port is given.
                If ftpUri.Port > 0 Then
                    client.Port = ftpUri.Port
                End If

                'Optional SSL handling
                AddHandler client.ValidateCertificate, AddressOf insClient_ValidateCertificate

                ' Explicit mode connects in plain text and upgrades the control channel to TLS,
                ' and DataConnectionEncryption protects the data channel as well. Without the flag
                ' the session is unencrypted.
                If typEvent.FTPSecureFlag = YesNoType.Yes Then
                    client.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    client.Config.DataConnectionEncryption = True 'Explicit SSL
                End If

                ' PASVEX is passive mode in which the address reported by the server is ignored,
                ' and the data connection goes to the same host as the control connection.
                client.Config.DataConnectionType = FtpDataConnectionType.PASVEX

                client.Connect()

                If Not client.IsConnected Then
                    Throw New Exception("FTP client failed to connect.")
                End If

                Dim iCounter As Integer = 0
                Dim sExtension As String = Path.GetExtension(sFileName)
                While client.FileExists(sTargetPath)
                    iCounter += 1
                    sTargetPath = BuildTargetPath(ftpUri.AbsolutePath, Path.GetFileNameWithoutExtension(sFileName) & "_" & iCounter & sExtension)
                End While

                stream.Position = 0
                ' Overwrite replaces a file that appears between the FileExists loop and the
                ' upload. Only Success counts as success; any other returned status is logged as a
                ' failure.
                Dim result As FtpStatus = client.UploadStream(stream, sTargetPath, FtpRemoteExists.Overwrite)

                If result = FtpStatus.Success Then
                    clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, 226, "[FTP request data omitted]", "FTP Upload succeeded", $"FTP upload attempt {attempt} succeeded", typConnection)
                    Return True
                Else
                    clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, 0, "[FTP request data omitted]", "FTP Upload failed", $"FTP upload failed with status: {result.ToString}", typConnection)
                    Return False
                End If
            End Using

        Catch ex As Exception
            clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, 0, "[FTP request data omitted]", "FTP Upload failed", $"FTP upload attempt {attempt} failed: {ex.Message}", typConnection)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins a remote folder and a file name with exactly one slash. "/in/" and "/a.csv" give
    ''' "/in/a.csv"; "/" and "a.csv" give "/a.csv"; an empty folder also gives "/a.csv".
    ''' </summary>
    Private Shared Function BuildTargetPath(basePath As String, fileName As String) As String
        basePath = basePath.TrimEnd("/"c)
        fileName = fileName.TrimStart("/"c)
        Return $"{basePath}/{fileName}"
    End Function

    ''' <summary>
    ''' Handles FluentFTP's certificate validation for FTPS. A certificate without policy errors is
    ''' accepted. When the only error is a chain error, the chain is built again with revocation
    ''' checking off and unknown authorities and wrong key usage allowed, and the certificate is
    ''' accepted if that build succeeds. A name mismatch, or any other combination of errors, is
    ''' rejected. The handler runs synchronously and returns a completed task to fit the event's
    ''' signature.
    ''' </summary>
    Private Shared Function insClient_ValidateCertificate(control As FluentFTP.Client.BaseClient.BaseFtpClient, e As FtpSslValidationEventArgs) As Task
        'Accept the certificate if validation succeeds
        If e.PolicyErrors = Net.Security.SslPolicyErrors.None Then
            e.Accept = True

        ElseIf e.PolicyErrors = Net.Security.SslPolicyErrors.RemoteCertificateChainErrors Then
            'Allows chain errors due to self signed certificate on another ftp site
            Dim ch As New X509Certificates.X509Chain()
            ch.ChainPolicy.RevocationMode = X509Certificates.X509RevocationMode.NoCheck
            ch.ChainPolicy.VerificationFlags = X509Certificates.X509VerificationFlags.AllowUnknownCertificateAuthority Or X509Certificates.X509VerificationFlags.IgnoreWrongUsage
            If ch.Build(New X509Certificates.X509Certificate2(e.Certificate)) Then
                e.Accept = True
            Else
                e.Accept = False
            End If

        Else
            'Return invalid in any other case
            e.Accept = False
        End If
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' If the notification is delivered via api json, then the json is created in a stream
    ''' and posted to the configured url, once for each image source field
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields">List of fields</param>
    ''' <param name="lstAvailableFields">List of available fields</param>
    ''' <param name="lstData">List of dataview data</param>
    ''' <param name="typConnection">db connection object, loglevel etc</param>
    ''' <returns>Returns True if the data was sent successfully</returns>
    Public Shared Function ExportNotification_API(typEvent As cls_EventSetup,
                                                      lstFields As List(Of cls_EventFieldSetup),
                                                      lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                      lstData As List(Of DataView),
                                                      typConnection As clsConnectionVars,
                                                      typNotification As cls_Notification,
                                                      lstErrors As List(Of String),
                                                      enumExportType As LANTAVIA.Enums.EnumEmailAndExportType) As Boolean


        ' Posts one JSON request per image source field and returns True only if all succeed. And
        ' evaluates both sides, so every post is attempted even after a failure.
        Dim lstFilesList As List(Of String) = GetImageSourceFieldList(CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEvent.DataTypeID), eNotificationDataType), typEvent, lstFields, lstAvailableFields, lstData, typConnection)
        Dim bReturn As Boolean = True
        For Each sImageSourceField As String In lstFilesList
            bReturn = bReturn And ExportNotification_API_Single(typEvent, lstFields, lstAvailableFields, lstData, typConnection, typNotification, lstErrors, enumExportType, sImageSourceField)
        Next
        Return bReturn
    End Function

    ''' <summary>
    ''' Posts one export to the event URL. The body is the export stream read as UTF-8 text, and a
    ''' copy with AttachmentBytes masked and cut to 10,000 characters is used for logs. Up to three
    ''' attempts are made. Only 429, 502, 503 and 504 responses are retried, with waits from
    ''' Retry-After or an exponential backoff, while timeouts, connection errors and other statuses
    ''' stop at once. Every response is logged against the notification, and failures before the
    ''' first request are logged as pre-request failures and give False.
    ''' </summary>
    Public Shared Function ExportNotification_API_Single(typEvent As cls_EventSetup,
                                                     lstFields As List(Of cls_EventFieldSetup),
                                                     lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                     lstData As List(Of DataView),
                                                     typConnection As clsConnectionVars,
                                                     typNotification As cls_Notification,
                                                     lstErrors As List(Of String),
                                                     enumExportType As LANTAVIA.Enums.EnumEmailAndExportType,
                                                     sImageSourceField As String) As Boolean
        ' sJson and sPreviewJson are declared before the Try so the outer handler can include the
        ' preview when the failure comes after it was built.
        Dim sJson As String = Nothing
        Dim adResult As Boolean = False
        Dim iMaxRetries As Integer = 3
        Dim iBaseDelayMs As Integer = 5000  ' 5 seconds initial delay
        Dim iAttempt As Integer = 0
        Dim sPreviewJson As String = Nothing
        ' One Random per call supplies the 0 to 999 ms of jitter added to each wait.
        Dim rng As New Random()

        Try
            'Get JSON
            Dim eDataType As eNotificationDataType = CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typNotification.NotificationDataTypeID), eNotificationDataType)
            Dim eAuthenticationType As eAPIAuthorisationType = clsParamVar.GetEnum(typConnection, "API_AUTHORISATION_TYPE", typEvent.APIAuthorisationTypeID)
            ' If GetExportStream returns Nothing, creating the StreamReader raises and the outer
            ' handler logs a pre-request failure. A body that is not valid JSON fails the same way
            ' at JToken.Parse.
            Using msData As MemoryStream = GetExportStream(eDataType, typEvent, lstFields, lstAvailableFields, lstData, typConnection, lstErrors, sImageSourceField)
                Using reader As New StreamReader(msData, Encoding.UTF8, True, 1024, True)
                    sJson = reader.ReadToEnd()
                End Using
            End Using

            'Clean json for logging
            Dim jsonArray As JArray = Nothing
            ' A single object is wrapped in an array so that the masking loop handles both shapes.
            ' The masking changes only the parsed tokens; sJson, the text that is posted, still
            ' carries AttachmentBytes.
            Dim jtRoot As JToken = JToken.Parse(sJson)

            If jtRoot.Type = JTokenType.Array Then
                jsonArray = DirectCast(jtRoot, JArray)
            Else
                jsonArray = New JArray(jtRoot)
            End If

            For Each obj As JObject In jsonArray.OfType(Of JObject)()
                If obj.ContainsKey("AttachmentBytes") Then
                    obj("AttachmentBytes") = "Data removed as too large to log"
                End If
            Next
            sPreviewJson = jsonArray.ToString()

            ' Example: a preview of 25,000 characters keeps its first 10,000 followed by
            ' ...(truncated). The full body is still posted.
            If Not String.IsNullOrEmpty(sPreviewJson) AndAlso sPreviewJson.Length > 10000 Then
                sPreviewJson = sPreviewJson.Substring(0, 10000) & "...(truncated)"
            End If

            ' Retry loop
            Do While iAttempt < iMaxRetries
                iAttempt += 1

                Try
                    ' Each attempt builds its own HttpClient, so the headers added below are set
                    ' once for that client and do not accumulate across retries.
                    Using client As New Net.Http.HttpClient()
                        client.Timeout = TimeSpan.FromSeconds(30)  ' Reasonable short timeout - not 5, as can take longer than 5 sec to open/connect sometimes

                        ' Add auth headers based on user preference
                        If eAuthenticationType = eAPIAuthorisationType.API_TOKEN Then

                            'Support either standard API key in header, or standard Authorization bearer
                            If typEvent.APIKey.Equals("Authorization", StringComparison.OrdinalIgnoreCase) Then
                                ' With API_TOKEN the APIKey field picks the header. Authorization
                                ' sends the token as given, Bearer sends "Bearer " plus the token
                                ' in Authorization, and any other value is used as a custom header
                                ' name, such as x-api-key, carrying the token.
                                ' TryAddWithoutValidation accepts values that the typed headers
                                ' would reject.
                                client.DefaultRequestHeaders.TryAddWithoutValidation("Authorization", typEvent.APIToken)
                            ElseIf typEvent.APIKey.Equals("Bearer", StringComparison.OrdinalIgnoreCase) Then
                                client.DefaultRequestHeaders.TryAddWithoutValidation("Authorization", "Bearer " & typEvent.APIToken)
                            Else
                                client.DefaultRequestHeaders.TryAddWithoutValidation(typEvent.APIKey, typEvent.APIToken)
                            End If

                        ElseIf eAuthenticationType = eAPIAuthorisationType.BASIC_AUTH Then
                            ' Basic authentication encodes user:password as UTF-8 and then base64;
                            ' user a with password b gives YTpi.
                            Dim sCredentials As String = Convert.ToBase64String(Encoding.UTF8.GetBytes($"{typEvent.UserName}:{typEvent.Password}"))
                            client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Basic", sCredentials)
                        End If

                        Using content As New StringContent(sJson, Encoding.UTF8, "application/json")
                            ' PostAsync is waited on synchronously, so the calling thread blocks
                            ' for up to the 30-second timeout. The URL is used exactly as
                            ' configured.
                            Dim response As HttpResponseMessage = client.PostAsync(typEvent.Url, content).GetAwaiter().GetResult()

                            Using response
                                Dim Body As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                                If Not String.IsNullOrEmpty(Body) AndAlso Body.Length > 10000 Then
                                    Body = Body.Substring(0, 10000) & "...(truncated)"
                                End If

                                ' Any 2xx status counts as success. It is logged with the masked
                                ' preview, the response body and the reason phrase, and the loop
                                ' ends.
                                If response.IsSuccessStatusCode Then
                                    clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, response.StatusCode, sPreviewJson, Body, response.ReasonPhrase, typConnection)
                                    adResult = True
                                    Exit Do
                                Else
                                    Dim iStatus As Integer = CType(response.StatusCode, Integer)

                                    ' Transient status codes for retry (429, 502, 503, 504)
                                    Dim bTransient As Boolean = (iStatus = 429 OrElse iStatus = 502 OrElse iStatus = 503 OrElse iStatus = 504)

                                    ' Example: a 503 with Retry-After of 10 seconds waits 10,000
                                    ' ms plus up to 999 ms of jitter. A Retry-After date in the
                                    ' past gives a negative span, which is clamped to 0 before the
                                    ' jitter is added. Without the header the wait is the base
                                    ' delay plus jitter, capped at 60,000 ms.
                                    If bTransient Then
                                        Dim dDelay As TimeSpan? = Nothing

                                        If response.Headers.RetryAfter IsNot Nothing Then
                                            If response.Headers.RetryAfter.Delta.HasValue Then
                                                dDelay = response.Headers.RetryAfter.Delta.Value
                                            ElseIf response.Headers.RetryAfter.Date.HasValue Then
                                                dDelay = response.Headers.RetryAfter.Date.Value - DateTimeOffset.UtcNow
                                            End If
                                        End If

                                        Dim iDelay As Integer
                                        Dim strSource As String
                                        If dDelay.HasValue Then
                                            ' Use Retry-After header if provided
                                            iDelay = Math.Max(CInt(dDelay.Value.TotalMilliseconds), 0) + rng.Next(0, 1000) ' Add jitter up to 1 sec to avoid thundering herd problem
                                            strSource = "Retry-After"
                                        Else
                                            ' Exponential backoff with max cap (60 sec default)
                                            iDelay = Math.Min(iBaseDelayMs + rng.Next(0, 1000), 60000)
                                            strSource = "exponential backoff"
                                        End If

                                        ' The seconds shown in the log are rounded up, so a wait
                                        ' of 5,400 ms is reported as 6s.
                                        Dim iDelaySec As Integer = CInt(Math.Ceiling(iDelay / 1000))

                                        Dim strMessage = $"{iStatus} {response.ReasonPhrase} on attempt {iAttempt}. " &
                                                         $"Retrying in {iDelaySec}s ({strSource}). Response: {Body}"

                                        clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, response.StatusCode, sPreviewJson, Body, strMessage, typConnection)

                                        ' The wait happens after the failure is logged, including
                                        ' after the third attempt, before the loop condition ends
                                        ' the retries.
                                        Threading.Thread.Sleep(iDelay)

                                        ' Increase base delay only for backoff (not Retry-After)
                                        If Not dDelay.HasValue Then
                                            ' The new base is the larger of twice the actual wait
                                            ' and twice the old base, capped at 60,000 ms.
                                            ' Example: base 5,000 and a wait of 5,400 give 10,800,
                                            ' so the next wait is 10,800 plus jitter. A wait taken
                                            ' from Retry-After leaves the base unchanged.
                                            iBaseDelayMs = Math.Min(Math.Max(iDelay * 2, iBaseDelayMs * 2), 60000)
                                        End If

                                    Else
                                        ' Non-transient failure - log and stop
                                        Dim strMessage As String = String.Format("HTTPStatus - {0}. {1}", iStatus, response.ReasonPhrase)
                                        ' Other statuses, such as 400 or 401, are logged once with
                                        ' the HTTP status and reason and are not retried.
                                        clsNotificationLog.CreateNotificationLog(enumExportType, typNotification.ID, 0, response.StatusCode, sPreviewJson, Body, strMessage, typConnection)
                                        Exit Do
                                    End If
                                End If
                            End Using
                        End Using
                    End Using

                Catch ex As TaskCanceledException
                    ' HttpClient reports its 30-second timeout as TaskCanceledException. Timeouts,
                    ' request errors and unexpected exceptions all end the loop without a retry,
                    ' so the give-up message below appears only when all three attempts were used.
                    typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"Timeout/canceled on attempt {iAttempt}: {BuildExceptionDetails(ex)}")
                    Exit Do
                Catch ex As HttpRequestException
                    typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"HTTP request failed on attempt {iAttempt} | Url: {typEvent.Url} | Details: {BuildExceptionDetails(ex)}")
                    ' When the request failed at the socket level, the socket error name, such as
                    ' ConnectionRefused, and its number are logged as a second entry.
                    If TypeOf ex.InnerException Is Net.Sockets.SocketException Then
                        Dim socketEx = CType(ex.InnerException, Net.Sockets.SocketException)
                        typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"SocketError: {socketEx.SocketErrorCode} ({socketEx.ErrorCode})")
                    End If
                    Exit Do
                Catch ex As Exception
                    typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"Unexpected exception on attempt {iAttempt}: {BuildExceptionDetails(ex)}")
                    Exit Do
                End Try

            Loop

            ' iBaseDelayMs \ 1000 is integer division, so a base of 10,800 ms is reported as 10s.
            If Not adResult AndAlso iAttempt >= iMaxRetries Then
                typConnection.chlHandler.LogError(MethodBase.GetCurrentMethod.Name, $"Gave up after {iAttempt} attempts to {typEvent.Url}. Last planned backoff was {iBaseDelayMs \ 1000}s.")
            End If

            Return adResult

        Catch ex As Exception
            ' Reached only for failures outside the per-attempt Try, such as reading or parsing
            ' the body. The masked preview, when it was built, is included in the logged message.
            Dim strExtra As String = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            ex.Data("ExtraInfo") = strExtra

            Dim sLoggedRequestBody As String = If(String.IsNullOrEmpty(sPreviewJson), "(no request body)", sPreviewJson)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception($"Pre-request failure for {typEvent.Url}. Request: {sLoggedRequestBody}", ex))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins the type name and message of the exception and of each inner exception with arrows,
    ''' outermost first, for example HttpRequestException: message --&gt; SocketException: message.
    ''' </summary>
    Private Shared Function BuildExceptionDetails(ex As Exception) As String
        ' Walk through inner exceptions for full context
        Dim sb As New StringBuilder()
        Dim currentEx As Exception = ex
        While currentEx IsNot Nothing
            sb.Append(currentEx.GetType().Name & ": " & currentEx.Message)
            currentEx = currentEx.InnerException
            If currentEx IsNot Nothing Then sb.Append(" --> ")
        End While
        Return sb.ToString()
    End Function

#End Region


#Region "Image functions - calls crystal reports"
    ''' <summary>
    ''' Creates the image notification for the given image source field as a memory stream
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_ImageStream(typEvent As cls_EventSetup,
                                                          lstFields As List(Of cls_EventFieldSetup),
                                                          lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                          lstData As List(Of DataView),
                                                          typConnection As clsConnectionVars,
                                                          lstErrors As List(Of String),
                                                          sImageSourceField As String) As MemoryStream
        ' Builds one image for the given image source field into a new MemoryStream, using values
        ' from the first row of the first view. Missing inputs are reported through lstErrors and
        ' give Nothing. The source field selects the writer: POD file or report, POP report,
        ' consignment print or consignment labels, with either-POD mode choosing between report
        ' and file. The stream is returned at the position its writer left. An exception is logged
        ' with the event summary, after which the function returns Nothing.
        Try
            ' lstErrors is passed by value, so when the caller passed Nothing, the list created
            ' here collects messages the caller never sees.
            If lstErrors Is Nothing Then
                lstErrors = New List(Of String)()
            End If

            If typEvent Is Nothing Then
                lstErrors.Add("ExportNotification_ImageStream: typEvent is Nothing")
                Return Nothing
            End If

            If lstFields Is Nothing OrElse lstAvailableFields Is Nothing Then
                lstErrors.Add("ExportNotification_ImageStream: field lists are not provided")
                Return Nothing
            End If

            If lstData Is Nothing OrElse lstData.Count = 0 OrElse lstData(0) Is Nothing Then
                lstErrors.Add("ExportNotification_ImageStream: no data provided")
                Return Nothing
            End If

            If typConnection Is Nothing Then
                lstErrors.Add("ExportNotification_ImageStream: typConnection is Nothing")
                Return Nothing
            End If
            If typConnection.chlHandler Is Nothing Then
                lstErrors.Add("ExportNotification_ImageStream: typConnection.chlHandler is Nothing")
                Return Nothing
            End If

            Dim fstStream As MemoryStream = New MemoryStream()

            Dim eDataType As eNotificationDataType
            Dim eImagetype As EImageFormat

            Dim lConsignmentID As Long = 0
            Dim lPODID As Long = 0
            Dim lPopID As Long = 0

            ' The event object is changed in place, so the caller's typEvent keeps this source
            ' field after the call and GetExtraLoggingInfo reports it.
            typEvent.ImageSourceField = sImageSourceField

            Dim dtvData As DataView = lstData(0)

            ' Only the four image data types set a format; any other data type leaves eImagetype
            ' at its default enum value.
            eDataType = CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEvent.DataTypeID), eNotificationDataType)
            Select Case eDataType
                Case eNotificationDataType.ImagePDF
                    eImagetype = EImageFormat.PDF
                Case eNotificationDataType.ImagePNG
                    eImagetype = EImageFormat.PNG
                Case eNotificationDataType.ImageJPG
                    eImagetype = EImageFormat.JPG
                Case eNotificationDataType.ImageTIF
                    eImagetype = EImageFormat.TIF
            End Select

            'Assume all extra data such as PODID etc will be present in the first row of data
            If dtvData.Table.Columns.Contains("PODID") Then
                ' PODID, POPID and ConsignmentID come from the first row when their columns exist
                ' and stay 0 otherwise. A DBNull in a present column makes CLng raise.
                lPODID = CLng(dtvData(0)("PODID"))
            End If
            If dtvData.Table.Columns.Contains("POPID") Then
                lPopID = CLng(dtvData(0)("POPID"))
            End If
            If dtvData.Table.Columns.Contains("ConsignmentID") Then
                lConsignmentID = CLng(dtvData(0)("ConsignmentID"))
            End If

            Dim sFileName As String

            Dim bUseEitherPOD As Boolean = clsClientPreferences.GetClientPrefDefaultID("NOTIFICATION_USE_EITHER_POD", typConnection) = clsYesNoVar.Yes(typConnection)

            If Not bUseEitherPOD Then bUseEitherPOD = (typEvent.ImageSourceField.ToLower = FIELDNAME_PODEITHER.ToLower)
            ' In either-POD mode a positive PODID renders the report. Otherwise a non-empty
            ' PODImageFileName in the first row loads the stored file, so that column must exist.
            ' Errors inside the Add helpers are logged there and do not stop this method.
            If bUseEitherPOD AndAlso (typEvent.ImageSourceField.ToLower = FIELDNAME_PODIMAGEFILENAME.ToLower Or typEvent.ImageSourceField.ToLower = FIELDNAME_PODREPORT.ToLower Or typEvent.ImageSourceField.ToLower = FIELDNAME_PODEITHER.ToLower) Then
                If lPODID > 0 Then
                    'Try to get the POD Report (crystal report)
                    AddPODReportToFileStream(lPODID, lConsignmentID, eImagetype, fstStream, typConnection)
                Else
                    If Not dtvData(0)(FIELDNAME_PODIMAGEFILENAME).ToString = "" Then
                        sFileName = dtvData(0)(FIELDNAME_PODIMAGEFILENAME).ToString
                        AddPODImageFileToFileStream(sFileName, eImagetype, fstStream, typConnection)
                    End If
                End If

            Else
                ' Outside either-POD mode the names are compared case-sensitively with = against
                ' the constants, unlike the ToLower checks above. A differently cased name such as
                ' podreport matches none of them and yields an empty stream.
                If typEvent.ImageSourceField = FIELDNAME_PODIMAGEFILENAME Then
                    sFileName = dtvData(0)(typEvent.ImageSourceField).ToString

                    'just log the value of the error if no image file found - dont throw error 3/12/18 as need to output the other images if present
                    If Not sFileName = "" Then
                        AddPODImageFileToFileStream(sFileName, eImagetype, fstStream, typConnection)
                    Else
                        Dim sConNo As String = ""
                        If dtvData.Table.Columns.Contains("Consignment_Number") Then
                            sConNo = dtvData(0)("Consignment_Number").ToString
                        End If
                        lstErrors.Add(typConnection.chlHandler.GetMLMessage("NotificationExport_1", sConNo))
                    End If
                End If
                If typEvent.ImageSourceField = FIELDNAME_PODREPORT Then
                    AddPODReportToFileStream(lPODID, lConsignmentID, eImagetype, fstStream, typConnection)
                End If
            End If

            If typEvent.ImageSourceField = FIELDNAME_POPREPORT Then
                AddPOPReportToFileStream(lPopID, lConsignmentID, eImagetype, fstStream, typConnection)
            End If

            ' Consignment print and labels take the consignment ID from the row's ID column, not
            ' from ConsignmentID.
            If typEvent.ImageSourceField = FIELDNAME_ConsignmentPrint Then
                AddConsignmentToFileStream(CLng(dtvData(0)("ID")), eImagetype, fstStream, typConnection)
            End If

            If typEvent.ImageSourceField = FIELDNAME_ConsignmentLabels Then
                AddConsignmentLabelToFileStream(CLng(dtvData(0)("ID")), eImagetype, fstStream, typConnection)
            End If

            Return fstStream

        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Alternate (older) version for single image notification types - not necessary once migrated to new structure
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_Image(typEvent As cls_EventSetup,
                                                          lstFields As List(Of cls_EventFieldSetup),
                                                          lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                          lstData As List(Of DataView),
                                                          typConnection As IConnectionVars,
                                                          lstErrors As List(Of String)) As Boolean
        ' Writes one image file per image source field directly to disk and returns True only if
        ' all were written. And keeps later files going after a failure.
        Dim bReturn As Boolean = True
        Dim lstFilesList As List(Of String) = GetImageSourceFieldList(CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEvent.DataTypeID), eNotificationDataType), typEvent, lstFields, lstAvailableFields, lstData, typConnection)
        ' The source name is added to the file name only when there are two or more sources.
        ' Example: sources PODReport and ConsignmentLabels with FileName Doc and extension pdf
        ' give Doc_PODReport.pdf and Doc_Label.pdf, while a lone PODReport gives Doc.pdf.
        For Each sImageSourceField As String In lstFilesList
            'If we have more than 1 image to generate then add the image source field name to the file name to make it unique
            Dim sFileName As String = GetNotificationFileName(typEvent, lstFields, lstAvailableFields, lstData, typConnection, CStr(IIf(lstFilesList.Count > 1, sImageSourceField, Nothing)))
            bReturn = bReturn And ExportNotification_Image_Single(typEvent, lstFields, lstAvailableFields, lstData, typConnection, lstErrors, sImageSourceField, sFileName)
        Next
        Return bReturn
    End Function

    ''' <summary>
    ''' Alternate (older) version for single image notification types - not necessary once migrated to new structure
    ''' </summary>
    ''' <param name="typEvent"></param>
    ''' <param name="lstFields"></param>
    ''' <param name="lstAvailableFields"></param>
    ''' <param name="lstData"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function ExportNotification_Image_Single(typEvent As cls_EventSetup,
                                                          lstFields As List(Of cls_EventFieldSetup),
                                                          lstAvailableFields As List(Of cls_EventFieldAvailable),
                                                          lstData As List(Of DataView),
                                                          typConnection As IConnectionVars,
                                                          lstErrors As List(Of String),
                                                          sImageSourceField As String,
                                                          sFileName As String) As Boolean

        ' Renders one image into memory with the same source-field rules as
        ' ExportNotification_ImageStream, then replaces any existing file at sFileName with the
        ' bytes. Columns are read from the first row directly, so PODID, ConsignmentID or POPID
        ' must exist wherever a branch reads them without a column check. An existing file that
        ' cannot be deleted gives False, and any other error is logged and gives False. Unlike the
        ' CSV, XML and JSON file exports, no folder is created, so FileLocation must already
        ' exist.
        Try
            Dim fstStream As MemoryStream = New MemoryStream()

            ' As in the stream version, the caller's event object keeps this image source field
            ' afterwards.
            typEvent.ImageSourceField = sImageSourceField

            Dim eDataType As eNotificationDataType = CType(clsParamVar.GetEnum(typConnection, "NOTIFICATION_DATATYPE", typEvent.DataTypeID), eNotificationDataType)

            Dim bUseEitherPOD As Boolean = clsClientPreferences.GetClientPrefDefaultID("NOTIFICATION_USE_EITHER_POD", typConnection) = clsYesNoVar.Yes(typConnection)
            Dim eImagetype As EImageFormat

            Select Case eDataType
                Case eNotificationDataType.ImagePDF
                    eImagetype = EImageFormat.PDF
                Case eNotificationDataType.ImagePNG
                    eImagetype = EImageFormat.PNG
                Case eNotificationDataType.ImageJPG
                    eImagetype = EImageFormat.JPG
                Case eNotificationDataType.ImageTIF
                    eImagetype = EImageFormat.TIF
            End Select

            ' The three IDs start at 0 and are filled only by the branch that needs them.
            Dim lPODID, lConsignmentID, lPopID As Long

            If Not bUseEitherPOD Then bUseEitherPOD = (typEvent.ImageSourceField.ToLower = FIELDNAME_PODEITHER.ToLower)
            If bUseEitherPOD AndAlso (typEvent.ImageSourceField.ToLower = FIELDNAME_PODIMAGEFILENAME.ToLower Or typEvent.ImageSourceField.ToLower = FIELDNAME_PODREPORT.ToLower Or typEvent.ImageSourceField.ToLower = FIELDNAME_PODEITHER.ToLower) Then
                If lstData(0).Table.Columns.Contains("PODID") Then
                    lPODID = CLng(lstData(0)(0)("PODID"))
                End If
                lConsignmentID = CLng(lstData(0)(0)("COnsignmentID"))


                If lPODID > 0 Then
                    'Try to get the POD Report (crystal report)
                    AddPODReportToFileStream(lPODID, lConsignmentID, eImagetype, fstStream, typConnection)
                Else
                    If Not lstData(0)(0)(FIELDNAME_PODIMAGEFILENAME).ToString = "" Then
                        AddPODImageFileToFileStream(lstData(0)(0)(FIELDNAME_PODIMAGEFILENAME).ToString, eImagetype, fstStream, typConnection)
                    End If
                End If
            Else
                If typEvent.ImageSourceField = FIELDNAME_PODIMAGEFILENAME Then
                    Dim sPODFileName = lstData(0)(0)(typEvent.ImageSourceField).ToString
                    If sPODFileName = "" Then
                        Dim sConNo As String = ""
                        If lstData(0).Table.Columns.Contains("Consignment_Number") Then
                            sConNo = lstData(0)(0)("Consignment_Number").ToString
                        End If
                        lstErrors.Add(typConnection.chlHandler.GetMLMessage("NotificationExport_1", sConNo))
                    Else
                        AddPODImageFileToFileStream(sPODFileName, eImagetype, fstStream, typConnection)
                    End If

                End If

                If typEvent.ImageSourceField = FIELDNAME_PODREPORT Then
                    lPODID = CLng(lstData(0)(0)("PODID"))
                    lConsignmentID = CLng(lstData(0)(0)("COnsignmentID"))

                    AddPODReportToFileStream(lPODID, lConsignmentID, eImagetype, fstStream, typConnection)
                End If
            End If

            If typEvent.ImageSourceField = FIELDNAME_POPREPORT Then
                lPopID = CLng(lstData(0)(0)("POPID"))
                lConsignmentID = CLng(lstData(0)(0)("ConsignmentID"))

                AddPOPReportToFileStream(lPopID, lConsignmentID, eImagetype, fstStream, typConnection)
            End If

            If typEvent.ImageSourceField = FIELDNAME_ConsignmentPrint Then
                lConsignmentID = CLng(lstData(0)(0)("ID"))
                AddConsignmentToFileStream(lConsignmentID, eImagetype, fstStream, typConnection)
            End If

            If typEvent.ImageSourceField = FIELDNAME_ConsignmentLabels Then
                lConsignmentID = CLng(lstData(0)(0)("ID"))
                AddConsignmentLabelToFileStream(lConsignmentID, eImagetype, fstStream, typConnection)
            End If

            If File.Exists(sFileName) Then 'Try deleting the file first
                Try
                    File.Delete(sFileName)
                Catch ex As Exception
                    Return False
                End Try
            End If
            Using fsFile As Stream = File.Create(sFileName)

                If fsFile IsNot Nothing Then
                    ' WriteTo copies the whole buffer regardless of position, so the bytes written
                    ' by the Add helpers go out without a rewind. If no branch matched, an empty
                    ' file is still created and True is returned.
                    fstStream.WriteTo(fsFile)
                    fsFile.Flush()
                    Return True
                Else
                    Return False
                End If
            End Using

        Catch ex As Exception
            ex.Data("ExtraInfo") = GetExtraLoggingInfo(typEvent, lstData, typConnection)
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try

    End Function

#End Region

End Class
