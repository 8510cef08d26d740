' Loads a named report layout (XML) and its SQL from the printing-format table, runs that SQL into
' a DataSet of named tables, gathers the pictures the layout uses, and hands everything to a
' shared PrintPreview object for preview, printer, PDF file or PDF stream output. GetPrintingData
' is the common path: it resets the outputs, reads the format row with its linked images, fills
' placeholders in the stored SQL and lets GetReportDataset split it into tagged blocks via
' GetSQLStatements. The output methods then replace %UserName% and, except PrintToPrinter,
' %PrintedOn% in the layout before calling the preview. All output methods go through the one
' static _prnPreview, so its EditingMode and the static PrintPreview.SuppressErrors and
' ErrorException carry over between calls. Methods catch exceptions and pass them to
' typConnection.chlHandler.Err_Handler instead of throwing.
Option Strict Off
Option Explicit On

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Print_Preview
Imports System.Drawing.Printing

Public Class clsPrinting
    ''' <summary>
    ''' Shared by every output method; the single-report Print only ever sets EditingMode to True,
    ''' so once a super user has printed, it stays True until the multi-report Print sets it again.
    ''' </summary>
    Private Shared _prnPreview As New PrintPreview(False)
    Public Shared ReadOnly Property PrintPreviewObject() As PrintPreview
        Get
            Return _prnPreview
        End Get
    End Property
    ''' <summary>
    ''' Replaces each key of hstCondition in the SQL with its value, ignoring case, e.g. key "%id%"
    ''' with value "5" turns "WHERE ID = %id%" into "WHERE ID = 5". Values are inserted as given, so
    ''' the caller must supply any quoting, and keys are taken in Hashtable enumeration order.
    ''' </summary>
    Private Shared Sub SetPrintingSQLCondition(ByRef sSQL As String, ByVal hstCondition As Hashtable, ByVal typConnection As IConnectionVars)
        Try
            For Each sKey As String In hstCondition.Keys
                sSQL = Replace(sSQL, sKey, hstCondition(sKey), , , CompareMethod.Text)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the ByRef outputs to a DataSet holding one empty table named "Table" and an empty XML
    ''' string, so a caller that finds sReportXML still empty knows no format was loaded.
    ''' </summary>
    Private Shared Sub SetInitialiseReport(ByRef dtsReport As DataSet, ByRef sReportXML As String, ByVal typConnection As IConnectionVars)
        Try
            dtsReport = New DataSet
            dtsReport.Tables.Add("Table")
            sReportXML = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Walks the XML tree recursively and stores the trimmed inner text of each PICTURE element as
    ''' both key and value, so repeated names collapse into one entry and their case is kept. The
    ''' name is recorded while looping over the node's children, so a PICTURE element is only
    ''' counted when it has at least one child node, such as its text.
    ''' </summary>
    Private Shared Sub SetImageName(ByRef hstImagesName As Hashtable, ByVal xmlNode As XML.XmlNode, ByVal typConnection As IConnectionVars)
        Try
            Dim I As Integer
            Dim sName As String = ""
            If IsNothing(xmlNode) Then Exit Sub
            For I = 0 To xmlNode.ChildNodes.Count - 1
                If (UCase(xmlNode.Name) = "PICTURE") Then

                    sName = xmlNode.InnerText.Trim
                    If Not sName = "" Then hstImagesName(sName) = sName
                End If
                ' Only children that have children of their own are descended into; leaf nodes are
                ' never visited as xmlNode.
                If xmlNode.ChildNodes(I).HasChildNodes Then
                    SetImageName(hstImagesName, xmlNode.ChildNodes(I), typConnection)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the distinct picture names used by a layout, or an empty table for empty XML. The
    ''' walk starts at the document's first child, so an XML declaration placed before the root
    ''' element would be the starting node and yield no names.
    ''' </summary>
    Public Shared Function GetImagesName(ByVal sReportXML As String, ByVal typConnection As IConnectionVars) As Hashtable
        Dim hstImagesName As New Hashtable
        Try
            Dim xmlDocument As New XML.XmlDocument
            If sReportXML = "" Then Return hstImagesName
            xmlDocument.LoadXml(sReportXML)
            If xmlDocument.HasChildNodes Then

                Dim xmlReportNode As XML.XmlNode = xmlDocument.ChildNodes(0)
                ' Exit Try skips straight to the final Return with whatever has been collected.
                If IsNothing(xmlReportNode) Then Exit Try
                SetImageName(hstImagesName, xmlReportNode, typConnection)
            End If
        Catch ex As Exception
            ' Attaches the XML that failed to parse to the exception so the error handler can show
            ' it.
            ex.Data("ExtraInfo") = "XML was: " & vbCrLf & sReportXML
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return hstImagesName
    End Function
    ''' <summary>
    ''' Fills dtsReport, sReportXML and hstImages for one report. It returns True whenever no
    ''' exception escapes, even when the report is not found or the query failed, so callers test
    ''' sReportXML for "" instead. hstImages must already exist, because entries are assigned into
    ''' it.
    ''' </summary>
    Public Shared Function GetPrintingData(ByVal sReportName As String, _
                                           ByRef dtsReport As DataSet, _
                                           ByRef sReportXML As String, _
                                           ByRef hstImages As Hashtable, _
                                           ByVal typConnection As IConnectionVars, _
                                           Optional ByVal hstCondition As Hashtable = Nothing, _
                                           Optional ByVal lRecordCount As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            SetInitialiseReport(dtsReport, sReportXML, typConnection)
            sSQL = sSQL & " SELECT " & vbCrLf
            sSQL = sSQL & "    P.[Report]" & vbCrLf
            sSQL = sSQL & "   ,P.[SQL_Statement]" & vbCrLf
            sSQL = sSQL & "   ,I.[Name]" & vbCrLf
            sSQL = sSQL & "   ,I.[ImageContent] " & vbCrLf
            sSQL = sSQL & " FROM " & vbCrLf
            ' The format row is filtered by name through clsPrintingFormat's SQL and then LEFT
            ' JOINed to its images, so a format without images still yields one row, and a format
            ' with several images yields one row per image with Report and SQL_Statement repeated.
            sSQL = sSQL & "   (" & clsPrintingFormat.GetSQL_PrintingFormat(typConnection, " WHERE [Name] = " & _
                                                                            typConnection.dbcConnector.Str2SQL(sReportName)) & ") AS [P]" & vbCrLf
            sSQL = sSQL & "   LEFT JOIN " & vbCrLf
            sSQL = sSQL & "   [PrintingImage] AS [PI]" & vbCrLf
            sSQL = sSQL & "   ON P.ID = PI.PrintingFormatID " & vbCrLf
            sSQL = sSQL & "   LEFT JOIN " & vbCrLf
            sSQL = sSQL & "   [Images] AS [I]" & vbCrLf
            sSQL = sSQL & "   ON PI.ImageID = I.ID " & vbCrLf
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            With typConnection.dbcConnector
                ' DatasetIsEmpty gives three outcomes: an execution error is reported, an empty
                ' result leaves the reset outputs untouched, and only a filled result loads the
                ' report.
                Select Case .DatasetIsEmpty(dtsTemp)
                    Case TrueFalseErrorType.ErrerInExecution
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.True
                        'Nicht vorhanden
                    Case TrueFalseErrorType.False
                        With dtsTemp.Tables(0)
                            ' Report and SQL_Statement are the same on every joined row, so row 0
                            ' is enough.
                            sReportXML = .Rows(0)("Report")
                            sSQL = .Rows(0)("SQL_Statement")
                            Dim sKey As String = ""
                            For I As Integer = 0 To .Rows.Count - 1
                                sKey = .Rows(I).Item("Name").ToString.Trim
                                ' Rows with a blank image name or null content are skipped; names
                                ' are uppercased, so later lookups in hstImages must use uppercase
                                ' keys.
                                If (sKey <> "") AndAlso _
                                   (Not IsDBNull(.Rows(I).Item("ImageContent"))) Then _
                                hstImages(sKey.ToUpper) = clsImages.BytesToImage(.Rows(I).Item("ImageContent"), typConnection)
                            Next
                        End With
                        ' Caller conditions are applied before %langid% and %recordcount%, so a
                        ' condition value containing those tokens is replaced as well. With the
                        ' default lRecordCount of 0, "%recordcount%" becomes "0".
                        If Not sSQL = "" Then
                            If Not IsNothing(hstCondition) Then SetPrintingSQLCondition(sSQL, hstCondition, typConnection)
                            sSQL = Replace(sSQL, "%langid%", typConnection.chlHandler.Language.CurrentLanguageID, , , CompareMethod.Text)
                            sSQL = Replace(sSQL, "%recordcount%", lRecordCount, , , CompareMethod.Text)
                            ' Replaces the initial DataSet; when the stored SQL is empty,
                            ' dtsReport keeps the single empty "Table".
                            dtsReport = GetReportDataset(sSQL, typConnection)
                        End If
                End Select
            End With
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Splits the stored SQL into blocks of the form "&lt;|START|=Name&gt;statement&lt;|END|&gt;",
    ''' matched ignoring case. For "&lt;|START|=Orders&gt;SELECT * FROM O&lt;|END|&gt;" the tag ends
    ''' at position 16, so lCnt moves from 1 to 10 and the name is Mid(s, 10, 6) = "Orders", then
    ''' the statement runs from 17 up to "&lt;|END|&gt;". Text outside the tags is ignored.
    ''' </summary>
    Private Shared Function GetSQLStatements(ByVal sSQL_Statements As String, ByVal typConnection As IConnectionVars) As cls_Printing_SQL_Statement()
        Dim typSQL_Statements() As cls_Printing_SQL_Statement = {}
        Try
            Dim lCnt As Integer = 1
            Dim lEndPointer As Integer
            Dim sTableName As String = ""
            Dim sSQL As String = ""
            While lCnt > 0
                lCnt = InStr(lCnt, sSQL_Statements, "<|START|=", CompareMethod.Text)
                If lCnt < 1 Then Exit While
                lEndPointer = InStr(lCnt, sSQL_Statements, ">", CompareMethod.Text)
                ' InStr returns 0 when nothing is found, which is less than lCnt, so a missing ">"
                ' or "<|END|>" ends parsing while keeping the blocks found so far.
                If lEndPointer < lCnt Then Exit While
                lCnt = lCnt + Len("<|START|=")
                sTableName = Mid(sSQL_Statements, lCnt, lEndPointer - lCnt)
                lCnt = lEndPointer + 1
                lEndPointer = InStr(lCnt, sSQL_Statements, "<|END|>", CompareMethod.Text)
                If lEndPointer < lCnt Then Exit While
                sSQL = Mid(sSQL_Statements, lCnt, lEndPointer - lCnt)
                lCnt = lEndPointer + 1
                ' Blocks with an empty name or empty statement are dropped; each kept block grows
                ' the array by one.
                If Not sTableName = "" And Not sSQL = "" Then
                    ReDim Preserve typSQL_Statements(typSQL_Statements.Length)
                    typSQL_Statements(typSQL_Statements.Length - 1) = New cls_Printing_SQL_Statement
                    With typSQL_Statements(typSQL_Statements.Length - 1)
                        .TableName = sTableName
                        .SQL_Statement = sSQL
                    End With
                End If
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typSQL_Statements
    End Function
    ''' <summary>
    ''' Runs each tagged statement and names the resulting table after its tag, which is the name
    ''' the layout uses to find that data. An exception, including the one DataSet.Tables.Add raises
    ''' for a duplicate table name, stops the loop, and the tables added so far are returned.
    ''' </summary>
    Private Shared Function GetReportDataset(ByVal sSQL_Statements As String, ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsReport As New DataSet
        Try
            Dim dtbTemp As DataTable
            Dim typSQL_Statements() As cls_Printing_SQL_Statement = GetSQLStatements(sSQL_Statements, typConnection)
            For Each typStatement As cls_Printing_SQL_Statement In typSQL_Statements
                dtbTemp = typConnection.dbcConnector.GetDataTable(typStatement.SQL_Statement)
                dtbTemp.TableName = typStatement.TableName
                dtsReport.Tables.Add(dtbTemp)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return dtsReport
    End Function


    ''' <summary>
    ''' Reads one image by its exact stored name and returns Nothing when the query fails, no row
    ''' matches, or the content is null; only the first matching row is used.
    ''' </summary>
    Public Shared Function GetImage(ByVal sImageName As String, _
                                    ByVal typConnection As IConnectionVars) As System.Drawing.Image
        Dim imgReturn As System.Drawing.Image = Nothing
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT ImageContent FROM [Images] WHERE [Name] = " _
                 & typConnection.dbcConnector.Str2SQL(sImageName)
            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.ErrerInExecution
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.False
                    If Not IsDBNull(dtsTemp.Tables(0).Rows(0)("ImageContent")) Then _
                       imgReturn = clsImages.BytesToImage(dtsTemp.Tables(0).Rows(0)("ImageContent"), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return imgReturn
    End Function
    ''' <summary>
    ''' Runs one query per distinct picture name in the layout, and the keys keep the case written
    ''' in the layout. hstImage is only returned, empty, when an exception occurs.
    ''' </summary>
    Public Shared Function GetPrintingImages(ByVal sReportXML As String, ByVal typConnection As IConnectionVars) As Hashtable
        Dim hstImage As New Hashtable
        Try
            Dim hstImagesName As New Hashtable
            Dim hstImages As New Hashtable
            hstImagesName = GetImagesName(sReportXML, typConnection)
            For Each sName As String In hstImagesName.Keys
                hstImages(sName) = GetImage(sName, typConnection)

            Next
            Return hstImages
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return hstImage

    End Function

    ''' <summary>
    ''' Adds to the caller's table the pictures the layout needs, creating the table if it is
    ''' Nothing. Names are uppercased to match GetPrintingData's keys, and an image is fetched only
    ''' when its entry is missing or Nothing, so images already loaded are not queried again, while
    ''' names that found no image are queried again on each call.
    ''' </summary>
    Public Shared Function GetPrintingImages(ByVal sPrintingFormat As String, _
                                    ByRef hstImages As Hashtable, _
                                     ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim hstImagesName As Hashtable
            hstImagesName = GetImagesName(sPrintingFormat, typConnection)
            If IsNothing(hstImages) Then hstImages = New Hashtable
            For Each sKey As String In hstImagesName.Keys
                sKey = sKey.ToUpper
                If IsNothing(hstImages.Item(sKey)) Then
                    hstImages.Item(sKey) = GetImage(sKey, typConnection)
                End If
            Next
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Loads the report, fills %UserName% and %PrintedOn%, makes sure the root element's
    ''' FORMAT-NAME attribute equals sReportName and opens the preview. The boolean from
    ''' GetPrintingData is ignored; an empty layout ends the call silently.
    ''' </summary>
    Public Shared Sub Print(ByVal sReportName As String, _
                            ByVal typConnection As IConnectionVars, _
                            Optional ByVal hstCondition As Hashtable = Nothing, _
                            Optional ByVal prnOption As PrintingOptions = Nothing)
        Try
            Dim dtsReport As New DataSet
            Dim sReportXML As String = ""
            Dim hstImages As New Hashtable
            Dim sPrintedOn As String = ""
            Dim xmlDocument As New XML.XmlDocument

            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            If sReportXML = "" Then Return
            ' Formats one timestamp so every %PrintedOn% in the layout shows the same time.
            sPrintedOn = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")
            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
            sReportXML = Replace(sReportXML, "%PrintedOn%", sPrintedOn, , , CompareMethod.Text)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then _prnPreview.EditingMode = True
            xmlDocument.LoadXml(sReportXML)
            If xmlDocument.HasChildNodes Then

                Dim xmlReportNode As XML.XmlNode = xmlDocument.ChildNodes(0)
                ' The XML is written back only when the attribute is missing or holds another
                ' name; otherwise sReportXML is passed on unchanged.
                If xmlReportNode.Attributes("FORMAT-NAME") Is Nothing OrElse _
                   Not xmlReportNode.Attributes("FORMAT-NAME").Value = sReportName Then
                    If xmlReportNode.Attributes("FORMAT-NAME") Is Nothing Then
                        xmlReportNode.Attributes.Append(xmlDocument.CreateAttribute("FORMAT-NAME"))
                    End If
                    xmlReportNode.Attributes("FORMAT-NAME").Value = sReportName
                    sReportXML = xmlDocument.InnerXml
                End If
            End If
            _prnPreview.PrintPreview(sReportXML, _
                                     dtsReport, _
                                     typConnection.chlHandler.ApplicationObject, _
                                     hstImages, _
                                     prnOption)
            ' The images and DataSet are released only after PrintPreview has returned.
            hstImages.Clear()
            dtsReport.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints several reports through one preview. LoadReportInfo must succeed first, since it
    ''' fills each entry's layout, data and images and sets the parent object. EditingMode is set in
    ''' both directions here, unlike the single-report Print.
    ''' </summary>
    Public Shared Sub Print(ByVal typMultipleFormatPrinting As cls_PrintingInfo_Multiple, _
                            ByVal typConnection As IConnectionVars)
        Try
            If Not LoadReportInfo(typMultipleFormatPrinting, typConnection) Then Return
            _prnPreview.EditingMode = typConnection.chlHandler.SecurityObject.IsSuperUser
            _prnPreview.PrintPreview(typMultipleFormatPrinting)
            typMultipleFormatPrinting.ReportInfo.Clear()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one report straight to the printer described by pstSettings, without a preview. Only
    ''' %UserName% is replaced in this path, and EditingMode is left as it is.
    ''' </summary>
    Public Shared Sub PrintToPrinter(ByVal sReportName As String, _
                                     ByVal pstSettings As PrinterSettings, _
                                     ByVal typConnection As IConnectionVars, _
                                     Optional ByVal hstCondition As Hashtable = Nothing)
        Try
            Dim dtsReport As New DataSet
            Dim sReportXML As String = ""
            Dim hstImages As New Hashtable
            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            If sReportXML = "" Then Return
            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
            _prnPreview.PrintToPrinter(sReportXML, dtsReport, hstImages, pstSettings)
            dtsReport.Dispose()
            hstImages.Clear()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads data for every entry in order and returns False at the first entry whose layout is
    ''' empty, leaving the entries before it loaded. An empty list also gives False. %PrintedOn% is
    ''' formatted separately for each entry.
    ''' </summary>
    Private Shared Function LoadReportInfo(ByRef typPrintInfo As cls_PrintingInfo_Multiple, _
                                           ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            For Each typReportInfo As cls_PrintingInfo_Multiple.cls_ReportInfo In typPrintInfo.ReportInfo
                GetPrintingData(typReportInfo.ReportName, typReportInfo.ReportDataset, typReportInfo._ReportXML, typReportInfo.ReportImages, _
                                typConnection, typReportInfo.Condition)
                If typReportInfo._ReportXML = "" Then Return False
                typReportInfo._ReportXML = Replace(typReportInfo._ReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
                typReportInfo._ReportXML = Replace(typReportInfo._ReportXML, "%PrintedOn%", _
                                                   typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"), , , CompareMethod.Text)
            Next
            If typPrintInfo.ReportInfo.Count < 1 Then Return False
            typPrintInfo.ParentObject_Optional = typConnection.chlHandler.ApplicationObject
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Renders one report as PDF into a new MemoryStream, returning Nothing when the layout is
    ''' empty or an exception occurs.
    ''' </summary>
    Public Shared Function StreamToPDF(ByVal sReportName As String, _
                                       ByVal typConnection As IConnectionVars, _
                                       Optional ByVal hstCondition As Hashtable = Nothing) As IO.MemoryStream
        Try
            Dim dtsReport As New DataSet
            Dim sReportXML As String = ""
            Dim hstImages As New Hashtable
            Dim sPrintedOn As String = ""

            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            If sReportXML = "" Then Return Nothing
            sPrintedOn = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")
            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
            sReportXML = Replace(sReportXML, "%PrintedOn%", sPrintedOn, , , CompareMethod.Text)
            ' The library reports rendering errors through the static ErrorException, not by
            ' throwing; SuppressErrors is saved, forced to True when the connection suppresses
            ' messages, and restored after rendering.
            Dim bSuppressErrors As Boolean = PrintPreview.SuppressErrors
            If (typConnection.chlHandler.SuppressMessages) Then PrintPreview.SuppressErrors = True
            Dim streamPDF As New IO.MemoryStream
            _prnPreview.PrintTo(EnumExportType.PDF, _
                                sReportXML, _
                                dtsReport, Nothing, _
                                hstImages, _
                                "", _
                                streamPDF, Nothing)
            PrintPreview.SuppressErrors = bSuppressErrors
            ' The static error is reported and then cleared, so a later export does not report it
            ' again.
            If Not PrintPreview.ErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException)
                PrintPreview.ErrorException = Nothing
            End If
            hstImages.Clear()
            dtsReport.Dispose()
            Return streamPDF
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one report to the PDF file sFilePathAndName and uses the same SuppressErrors and
    ''' ErrorException handling as StreamToPDF.
    ''' </summary>
    Public Shared Function PrintToPDF(ByVal sFilePathAndName As String, _
                                      ByVal sReportName As String, _
                                      ByVal typConnection As IConnectionVars, _
                                      Optional ByVal hstCondition As Hashtable = Nothing) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim dtsReport As New DataSet
            Dim sReportXML As String = ""
            Dim hstImages As New Hashtable
            Dim sPrintedOn As String = ""

            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            ' Return Nothing in a Boolean function gives False.
            If sReportXML = "" Then Return Nothing
            sPrintedOn = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")
            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
            sReportXML = Replace(sReportXML, "%PrintedOn%", sPrintedOn, , , CompareMethod.Text)
            Dim bSuppressErrors As Boolean = PrintPreview.SuppressErrors
            If (typConnection.chlHandler.SuppressMessages) Then PrintPreview.SuppressErrors = True
            _prnPreview.PrintToPDF(sReportXML, _
                                   dtsReport, Nothing, _
                                   hstImages, _
                                   sFilePathAndName)
            PrintPreview.SuppressErrors = bSuppressErrors
            If Not PrintPreview.ErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException)
                PrintPreview.ErrorException = Nothing
            End If
            hstImages.Clear()
            dtsReport.Dispose()
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Exports several reports into one PDF file after LoadReportInfo succeeds. SuppressErrors is
    ''' set here and not restored, so its value stays in place for later calls, and ReportInfo is
    ''' not cleared afterwards.
    ''' </summary>
    Public Shared Function PrintToPDF(ByVal typPrintInfo As cls_PrintingInfo_Multiple, _
                                      ByVal sFilePathAndName As String, _
                                      ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            If Not LoadReportInfo(typPrintInfo, typConnection) Then Exit Try
            PrintPreview.SuppressErrors = typConnection.chlHandler.SuppressMessages
            _prnPreview.ExportTo(typPrintInfo, sFilePathAndName)
            If Not PrintPreview.ErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException)
                PrintPreview.ErrorException = Nothing
            End If
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return bReturn
    End Function
End Class
