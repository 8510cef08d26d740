' Reads and writes proof-of-delivery (POD) data for consignments. It builds the SQL for the POD
' columns of a TMS_Consignment row and moves the POD image or PDF through a document-storage web
' API. SavePOD renames the file after the consignment, builds the update (plus an audit entry when
' the flag is set), uploads the file, and only after a successful upload runs the SQL in one
' transaction, possibly raising a PODed event. GetPODDetail reads the row through GetPODClass,
' fetches the stored file and turns it into a displayable image, falling back to a cached PDF
' icon. The storage folder and icon are cached in shared fields, loaded lazily and kept for the
' life of the process, and errors go to the connection's handler instead of being thrown.
Option Explicit On
Option Strict On

Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports DevExpress.Pdf

Public Class clsPOD

    ''' <summary>
    ''' Storage folder, always ending in a backslash once loaded; it is filled by LoadImagePath on
    ''' the first call only, so whichever bFromWeb value the first caller passes decides the folder
    ''' for every later call.
    ''' </summary>
    Private Shared _sImagePath As String
    ''' <summary>
    ''' Cached PDF icon loaded by GetPDFIcon; it stays Nothing after a failed load, so the next call
    ''' tries again.
    ''' </summary>
    Friend Shared _imgPDFIcon As Image
    ''' <summary>
    ''' One shared helper serves every SaveFile and GetFile request in this class.
    ''' </summary>
    Private Shared gcmlAPIHelper As New CommonLibrary.APIHelper

#Region "Functions/Subroutines"
    ''' <summary>
    ''' The PDF filename is written only when bPodUpdateFlag is set, matching SavePOD, which uploads
    ''' a PDF under the same flag. Any other filename, including an empty one, is always written. On
    ''' an exception the returned text becomes a LogCriticalError call, so callers still receive SQL
    ''' they can run.
    ''' </summary>
    Public Shared Function GetSQL_SavePOD(ByVal typPOD As LANTAVIA.Entities.cls_POD, ByVal bPodUpdateFlag As Boolean,
                                          ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPOD

                sSQL = "UPDATE [TMS_Consignment]"
                sSQL += " SET "
                sSQL &= " [ActualDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                sSQL &= " ,[ActualDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)

                ' DeliveryDate takes ActualDeliveryTime, not ActualDeliveryDate, and only when the
                ' client preference equals the Yes value.
                If clsClientPreferences.GetClientPrefDefaultID("USE_ACTUAL_PICKUP_DELIVERY_DATES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    sSQL &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                End If

                sSQL &= " ,[PhysicalStatusID] = " & .PhysicalStatusID

                ' ToLower makes the test case-insensitive, so "POD_C100_1.PDF" counts as a PDF.
                If .PODImageFilename.ToLower.EndsWith(".pdf") Then
                    If bPodUpdateFlag Then
                        sSQL &= " ,[PODImageFilename] = " & typConnection.dbcConnector.Str2SQL(.PODImageFilename)
                    End If
                Else
                    sSQL &= " ,[PODImageFilename] = " & typConnection.dbcConnector.Str2SQL(.PODImageFilename)
                End If

                sSQL &= " WHERE [ID] = " & .ConsignmentID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Selects the five POD columns for one consignment; the ID is appended as a number, so no
    ''' quoting is needed.
    ''' </summary>
    Public Shared Function GetSQL_GetPOD(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "SELECT "
            sSQL &= " [ActualDeliveryDate] "
            sSQL &= " ,[ActualDeliveryTime]"
            sSQL &= " ,[PhysicalStatusID] "
            sSQL &= " ,[PODImageFilename] "
            sSQL &= " ,[PODID] "

            sSQL &= " FROM [TMS_Consignment] "
            sSQL &= " WHERE [ID] = " & lConsignmentID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a blank entity with ConsignmentID at its default when the ID is below 1, no row is
    ''' found or the read fails; GetPODDetail tests ConsignmentID &gt; 0 to tell a loaded row from a
    ''' blank one.
    ''' </summary>
    Private Shared Function GetPODClass(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_POD

        Dim typPODRecord As New LANTAVIA.Entities.cls_POD

        Try
            If lConsignmentID < 1 Then
                Exit Try
            End If
            Dim sSQL As String = ""
            Dim dsPOD As DataSet

            sSQL = GetSQL_GetPOD(lConsignmentID, typConnection)
            Dim typDbConnector As LANTAVIA.Interfaces.IDatabaseInterface = typConnection.dbcConnector
            dsPOD = typDbConnector.GetDataSet(sSQL)

            ' The emptiness check has three outcomes: FalseValue means a row exists, ErrorValue
            ' reports the connector's stored exception, and an empty result leaves the blank
            ' entity.
            Select Case typDbConnector.DatasetIsEmpty(dsPOD)
                Case LANTAVIA.Enums.TrueFalseErrorType.FalseValue
                    With dsPOD.Tables(0).Rows(0)
                        typPODRecord.ConsignmentID = lConsignmentID

                        ' Only the two date columns are checked for null; the other three are
                        ' converted directly, so a null in them throws and is sent to the handler.
                        If Not IsDBNull(.Item("ActualDeliveryDate")) Then
                            typPODRecord.ActualDeliveryDate = CDate(.Item("ActualDeliveryDate"))
                        End If

                        If Not IsDBNull(.Item("ActualDeliveryTime")) Then
                            typPODRecord.ActualDeliveryTime = CDate(.Item("ActualDeliveryTime"))
                        End If

                        typPODRecord.PhysicalStatusID = CLng(.Item("PhysicalStatusID"))
                        typPODRecord.PODImageFilename = CStr(.Item("PODImageFilename"))
                        typPODRecord.PODID = CLng(.Item("PODID"))

                    End With

                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorValue
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typDbConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPODRecord
    End Function

    ''' <summary>
    ''' Returns True only after any needed upload succeeds and the transaction commits; every other
    ''' path reaches End Function and yields the Boolean default, False. The caller's entity is
    ''' changed in place, since PODImageFilename is replaced by the stored name.
    ''' </summary>
    Public Shared Function SavePOD(ByVal typPOD As LANTAVIA.Entities.cls_POD, ByVal sPDFFilePath As String,
                                   ByVal bPodUpdateFlag As Boolean, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim bReturn As Boolean = True
            Dim sSQL As String = ""

            Dim n As String = ""
            ' Takes the extension, dot included, from the last dot: "scan.final.jpg" gives ".jpg",
            ' and a name with no dot leaves n empty.
            Dim nPos As Integer = InStrRev(typPOD.PODImageFilename, ".", -1, CompareMethod.Binary)
            If nPos > 0 Then n = Mid(typPOD.PODImageFilename, nPos)

            If typPOD.PODImageFilename.Trim = "" Then
                typPOD.PODImageFilename = ""
            Else
                ' For example, ConsignmentNo "C100" with n ".png" gives "POD_C100_1.png"; a name
                ' with no dot gives "POD_C100_1".
                typPOD.PODImageFilename = "POD_" & typPOD.ConsignmentNo & "_" & "1" & n
            End If

            sSQL = GetSQL_SavePOD(typPOD, bPodUpdateFlag, typConnection)
            ' Appending the audit SQL makes it commit or fail together with the update.
            If bPodUpdateFlag Then sSQL &= vbNewLine & clsAuditLog.GetSQLAuditLog(LANTAVIA.Enums.ENumAuditLog_SourceName.TMS_Consignment, LANTAVIA.Enums.EnumAuditLog_Action.Update, CStr(typPOD.ConsignmentID), "Consignment: " & typPOD.ConsignmentNo, typConnection, typPOD.ConsignmentID)
            Dim oFile As New LANTAVIA.Entities.cls_FileStructure
            ' Without the flag a PDF is neither uploaded nor written to the row, but bReturn stays
            ' True, so the dates and status are still saved.
            If n.ToLower = ".pdf" Then
                If bPodUpdateFlag Then  'only save PDF if the status has already been updated to POD
                    bReturn = SavePDFToServer(sPDFFilePath, typPOD, typConnection)
                End If
            Else
                ' Other files go to the cached image folder, which is the DEFAULT location unless
                ' a web caller loaded it first.
                LoadImagePath(typConnection)
                With oFile
                    .DirectoryFullPath = _sImagePath
                    ' When no image is supplied, a 1x1 transparent bitmap encoded as GIF is stored
                    ' as the file content.
                    If IsNothing(typPOD.PODImage) Then
                        Dim stream As New IO.MemoryStream
                        typPOD.PODImage = New Bitmap(1, 1, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                        typPOD.PODImage.Save(stream, Imaging.ImageFormat.Gif)
                        ' VB array bounds are inclusive, so an upper bound of Length - 1 gives
                        ' exactly Length bytes.
                        Dim myIcon(CInt(stream.Length - 1)) As Byte
                        stream.Seek(0, IO.SeekOrigin.Begin)
                        stream.Read(myIcon, 0, CInt(stream.Length))
                        .FileContent = myIcon
                    Else
                        ' A supplied image is encoded as PNG whatever extension n carries.
                        .FileContent = clsImages.ImageToBytes(typPOD.PODImage, LANTAVIA.Enums.EImageDocType.PNG, typConnection)
                    End If
                    .Filename = typPOD.PODImageFilename
                End With

                ' With no extension nothing is uploaded, yet bReturn stays True and the SQL still
                ' runs.
                If n.Length > 0 Then
                    Const sApi = "api/DocumentStorage/SaveFile"
                    ' The host and port come from sysInfo, and the request uses plain HTTP.
                    Dim sUrl As String = String.Format("http://{0}:{1}/{2}", sysInfo.ServerIP, sysInfo.ServerPortNo, sApi)
                    Dim request As New LANTAVIA.Entities.PostFileRequest With {
                        .Data = oFile
                    }
                    bReturn = gcmlAPIHelper.SaveFile(sUrl, request).IsSuccessStatusCode
                End If
            End If
            If bReturn Then
                ' The upload has already happened at this point, so if the transaction fails the
                ' stored file remains while the row keeps its old values.
                If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                    ' Because And evaluates both sides, the POD status ID is looked up even when
                    ' the filename is empty.
                    If typPOD.PODImageFilename <> "" And typPOD.PrevPhysicalStatusID <> clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.POD, LANTAVIA.Enums.ReturnTypes.NumField1, False) Then  'a POD image is present and the consignment was not already PODed, so create the POD event
                        clsEvent.CreateConsignmentEvent(eEventType.Tbl_Event_ConsignmentPODed, typPOD.ConsignmentID, 0, 0, Guid.NewGuid, typConnection, False, 0, 0)
                    End If
                    Return True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Looks up the image named PDF_ICON once and reuses it for every later call.
    ''' </summary>
    Public Shared Function GetPDFIcon(ByVal typConnection As IConnectionVars) As Drawing.Image
        Try
            If IsNothing(_imgPDFIcon) Then
                _imgPDFIcon = clsImages.BytesToImage(clsImages.GetImages(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL("PDF_ICON"), typConnection).ImageContent, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _imgPDFIcon
    End Function

    ''' <summary>
    ''' bFromWeb only matters if the folder path has not been loaded yet. A PDF yields a first-page
    ''' thumbnail or the icon, and any other file yields the decoded image, or Nothing with an empty
    ''' filename when the fetch fails.
    ''' </summary>
    Public Shared Function GetPODDetail(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bFromWeb As Boolean = False) As LANTAVIA.Entities.cls_POD

        Dim typReceiptD As New LANTAVIA.Entities.cls_POD
        Try
            Dim sImageFileFullPath As String = ""
            Dim oFile As LANTAVIA.Entities.cls_FileStructure = Nothing

            LoadImagePath(typConnection, bFromWeb)
            typReceiptD = GetPODClass(lConsignmentID, typConnection)
            With typReceiptD
                If .ConsignmentID > 0 AndAlso .PODImageFilename.Trim <> "" Then
                    sImageFileFullPath = _sImagePath
                    ' Any filename containing "PDF" anywhere, in any case, takes this branch, for
                    ' example "POD_PDF7_1.png" as well as "POD_C100_1.pdf".
                    If InStrRev(UCase(.PODImageFilename), "PDF") <> 0 Then
                        sImageFileFullPath &= typReceiptD.PODImageFilename
                        Const sApi As String = "api/DocumentStorage/GetFile"
                        Dim sUrl As String = String.Format("http://{0}:{1}/{2}", sysInfo.ServerIP, sysInfo.ServerPortNo, sApi)
                        Dim response = gcmlAPIHelper.GetFile(sUrl, sImageFileFullPath)
                        If response.IsSuccessStatusCode Then
                            ' Result blocks the calling thread until the response body has been
                            ' read.
                            oFile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LANTAVIA.Entities.cls_FileStructure)(response.Content.ReadAsStringAsync.Result())
                        End If
                        ' When the PDF is missing, the filename is kept and the icon is shown,
                        ' unlike the image branch, which clears the filename.
                        If oFile Is Nothing OrElse IsNothing(oFile.FileContent) Then
                            sImageFileFullPath = ""
                            .PODImage = GetPDFIcon(typConnection)
                        Else
                            Using documentProcessor As PdfDocumentProcessor = New PdfDocumentProcessor()
                                Using str As New IO.MemoryStream(oFile.FileContent)
                                    documentProcessor.LoadDocument(str)
                                    ' Renders page 1 (pages count from 1) as a bitmap whose
                                    ' longest side is 190 pixels.
                                    Dim img = documentProcessor.CreateBitmap(1, 190)
                                    .PODImage = img
                                End Using
                            End Using
                        End If
                    Else
                        sImageFileFullPath &= typReceiptD.PODImageFilename
                        Const sApi As String = "api/DocumentStorage/GetFile"
                        Dim sUrl As String = String.Format("http://{0}:{1}/{2}", sysInfo.ServerIP, sysInfo.ServerPortNo, sApi)
                        Dim response = gcmlAPIHelper.GetFile(sUrl, sImageFileFullPath)
                        If response.IsSuccessStatusCode Then
                            oFile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LANTAVIA.Entities.cls_FileStructure)(response.Content.ReadAsStringAsync.Result())
                        End If
                        If oFile Is Nothing OrElse IsNothing(oFile.FileContent) Then
                            .PODImage = Nothing
                            .PODImageFilename = ""
                        Else
                            .PODImage = clsImages.BytesToImage(oFile.FileContent, typConnection)
                            ' The filename returned by storage replaces the one read from the row.
                            .PODImageFilename = oFile.Filename
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReceiptD
    End Function

    ''' <summary>
    ''' Reads the local file and posts it as POD_&lt;ConsignmentNo&gt;_1.pdf to the "Default" POD
    ''' location, which is read fresh on each call instead of from _sImagePath. Returns the
    ''' response's success flag, or False on any exception.
    ''' </summary>
    Public Shared Function SavePDFToServer(ByVal sFilePathAndName As String, ByVal typPOD As LANTAVIA.Entities.cls_POD, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim oFile As New LANTAVIA.Entities.cls_FileStructure
            Dim sSaveFilePath As String = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", LANTAVIA.Enums.SearchParam_SortByTypes.LocationID, "Default").TextField1

            ' Adds the trailing separator: "D:\POD" becomes "D:\POD\".
            If Not sSaveFilePath.EndsWith("\") Then
                sSaveFilePath = sSaveFilePath & "\"
            End If

            oFile.DirectoryFullPath = sSaveFilePath

            Dim bytes = GetFileContent(sFilePathAndName, typConnection)
            oFile.FileContent = bytes
            oFile.Filename = "POD_" & typPOD.ConsignmentNo & "_1.pdf"

            Const sApi = "api/DocumentStorage/SaveFile"
            Dim sUrl = String.Format("http://{0}:{1}/{2}", sysInfo.ServerIP, sysInfo.ServerPortNo, sApi)

            Dim request As New LANTAVIA.Entities.PostFileRequest With {
                .Data = oFile
                }

            bReturn = gcmlAPIHelper.SaveFile(sUrl, request).IsSuccessStatusCode
            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Reads the whole file into memory. Any error, including a missing file or a length too large
    ''' for CInt, is discarded and the function returns Nothing, which SavePDFToServer then stores
    ''' as FileContent.
    ''' </summary>
    Public Shared Function GetFileContent(sFilePathAndName As String, typConnection As IConnectionVars) As Byte()

        Try

            Dim fs As IO.FileStream = New IO.FileStream(sFilePathAndName, IO.FileMode.Open)
            Dim br As IO.BinaryReader = New IO.BinaryReader(fs)
            Dim bytes = br.ReadBytes(CInt(fs.Length))
            br.Close()
            fs.Close()
            Return bytes

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' When bFromWeb is set, tries the WEB location first. Because VB treats Nothing as equal to
    ''' "", a non-web first call also reaches the DEFAULT lookup, as does an empty WEB value.
    ''' </summary>
    Private Shared Sub LoadImagePath(ByVal typConnection As IConnectionVars, Optional ByVal bFromWeb As Boolean = False)
        Try
            If IsNothing(_sImagePath) Then
                If bFromWeb Then
                    _sImagePath = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", LANTAVIA.Enums.SearchParam_SortByTypes.LocationID, "WEB").TextField1
                End If
                If _sImagePath = "" Then
                    _sImagePath = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", LANTAVIA.Enums.SearchParam_SortByTypes.LocationID, "DEFAULT").TextField1
                End If

                ' For example "E:\Images" becomes "E:\Images\", so a filename can be appended
                ' directly.
                If Right(_sImagePath, 1) <> "\" Then
                    _sImagePath &= "\"
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the status to the No-POD ID with a single ExecSQL outside any transaction and returns
    ''' the connector's result, or False on an exception.
    ''' </summary>
    Public Shared Function SetConsignmentToNoPOD(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim typConsignmentStatus As New clsConsignmentStatusVar(typConnection)
            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_Consignment] SET "
            sSQL &= " [PhysicalStatusID] = " & clsConsignmentStatusVar.StatusID_NoPOD
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lConsignmentID
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

End Class
