' Reads consignment photo records, builds delete SQL for them, and moves photos queued by handheld
' devices into the photo folder and the TMS_ConsignmentPhotos table. GetConsignmentPhotos gets its
' query from GetSQL_ConsignmentPhoto and maps the rows through Populate_TMS_ConsignmentPhotos,
' while GetSQL_Delete_ConsignmentPhoto only returns SQL text for the caller to run. The target
' folder comes from GetConsignmentPhotoDirectoryPath. SaveConsignmentPhoto and the queue processor
' both check each target path with IsPathInsideFolder before writing an image. Most errors are
' logged through typConnection.chlHandler rather than thrown; SaveConsignmentPhoto and
' GetConsignmentPhotoDirectoryPath have no Try of their own.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Newtonsoft.Json


Public Class clsConsignmentPhotos
    ''' <summary>
    ''' Returns an empty list, never Nothing, when the query finds no rows or fails. sSearchClause
    ''' is appended verbatim after the derived table, so it must carry its own WHERE or ORDER BY
    ''' keyword.
    ''' </summary>
    Public Shared Function GetConsignmentPhotos(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_ConsignmentPhotos)
        Dim lResult As New List(Of cls_TMS_ConsignmentPhotos)

        Try
            Dim sSQL As String = ""
            Dim dts As DataSet

            sSQL = GetSQL_ConsignmentPhoto(typConnection, sSearchClause)

            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    lResult = clsConsignmentPhotos.Populate_TMS_ConsignmentPhotos(dts, typConnection)
                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            dts = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' ID, ConsignmentID, EventTypeID, Latitude and Longitude are converted without a null check,
    ''' so a null in any of them throws. The catch logs that error and still returns the rows
    ''' already added. LastUpdated and LastUserID keep the object's defaults when null. The PDAUID
    ''' column that the query selects is not copied.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentPhotos(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_ConsignmentPhotos)
        Populate_TMS_ConsignmentPhotos = New List(Of cls_TMS_ConsignmentPhotos)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    Dim RowCounter As DataRow
                    For Each RowCounter In dtsDataset.Tables(0).Rows

                        Dim ConsignmentPhoto As New cls_TMS_ConsignmentPhotos

                        ConsignmentPhoto.ID = CLng(RowCounter("ID"))
                        ConsignmentPhoto.ConsignmentID = CLng(RowCounter("ConsignmentID"))
                        ConsignmentPhoto.EventTypeID = CInt(RowCounter("EventTypeID"))
                        ConsignmentPhoto.FileName = RowCounter("FileName").ToString
                        ConsignmentPhoto.Latitude = CDbl(RowCounter("Latitude"))
                        ConsignmentPhoto.Longitude = CDbl(RowCounter("Longitude"))
                        If Not IsDBNull(RowCounter("LastUpdated")) Then ConsignmentPhoto.LastUpdated = CDate(RowCounter("LastUpdated"))
                        If Not IsDBNull(RowCounter("LastUserID")) Then ConsignmentPhoto.LastUserID = CLng(RowCounter("LastUserID"))

                        Populate_TMS_ConsignmentPhotos.Add(ConsignmentPhoto)
                        ConsignmentPhoto = Nothing
                    Next RowCounter

                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the statement but does not run it, and deletes by ID alone. For ID 15 the result is '
    ''' DELETE FROM [TMS_ConsignmentPhotos]  WHERE  [ID] = 15'. The image file on disk is not
    ''' touched.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ConsignmentPhoto(typConsignmentPhoto As cls_TMS_ConsignmentPhotos, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLResult As String = ""
        Try
            sSQLResult = " DELETE FROM [TMS_ConsignmentPhotos] "

            sSQLResult &= " WHERE "

            ' catch on PK
            sSQLResult &= " [ID] = " & typConsignmentPhoto.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLResult
    End Function

    ''' <summary>
    ''' The derived table is aliased with the table's own name, so sCondition can filter or sort on
    ''' these columns as if it were querying the table. An example is ' WHERE ConsignmentID = 10';
    ''' the default empty string returns every row.
    ''' </summary>
    Public Shared Function GetSQL_ConsignmentPhoto(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQLResult As String = ""

        Try

            sSQLResult &= " SELECT "

            sSQLResult &= " * FROM ( SELECT " & vbCrLf

            sSQLResult &= "  Photo.[ID] " & vbCrLf
            sSQLResult &= ", Photo.[PDAUID] " & vbCrLf
            sSQLResult &= ", Photo.[ConsignmentID] " & vbCrLf
            sSQLResult &= ", Photo.[EventTypeID] " & vbCrLf
            sSQLResult &= ", Photo.[FileName] " & vbCrLf
            sSQLResult &= ", Photo.[Latitude] " & vbCrLf
            sSQLResult &= ", Photo.[Longitude] " & vbCrLf
            sSQLResult &= ", Photo.[LastUpdated] " & vbCrLf
            sSQLResult &= ", Photo.[LastUserID] " & vbCrLf

            sSQLResult &= "  FROM [TMS_ConsignmentPhotos] Photo " & vbCrLf

            sSQLResult &= "  ) AS [TMS_ConsignmentPhotos] "

            sSQLResult &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLResult

    End Function

    ''' <summary>
    ''' Nothing is written, and no error is raised, when the folder is not configured, the content
    ''' is Nothing, or sFileName resolves outside the folder. Bytes that do not decode as an image,
    ''' or a file system error, propagate to the caller.
    ''' </summary>
    Public Sub SaveConsignmentPhoto(sFileName As String, bytFileContent() As Byte, typConnection As IConnectionVars)
        'get the path first
        Dim dest As String = GetConsignmentPhotoDirectoryPath(typConnection)

        If Not String.IsNullOrEmpty(dest) AndAlso (IO.Directory.Exists(dest) OrElse (IO.Directory.CreateDirectory(dest)).Exists) Then 'ensure the path is correct
            If bytFileContent IsNot Nothing AndAlso IsPathInsideFolder(dest, IO.Path.Combine(dest, sFileName)) Then
                If IO.File.Exists(IO.Path.Combine(dest, sFileName)) Then
                    IO.File.Delete(IO.Path.Combine(dest, sFileName))
                End If

                Using ms As IO.Stream = New System.IO.MemoryStream(bytFileContent)
                    ' The bytes are decoded and saved through System.Drawing, so the file holds a
                    ' re-encoded image rather than the exact bytes received.
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                        img.Save(IO.Path.Combine(dest, sFileName))
                    End Using
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both paths are resolved to full form, so a name such as '..\other\x.jpeg' cannot escape the
    ''' folder. The separator is appended so that 'C:\Photos' does not accept 'C:\PhotosOld\x.jpeg'.
    ''' Case is ignored, as in Windows paths.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(sFolder As String, sPath As String) As Boolean
        Dim sBase As String = IO.Path.GetFullPath(sFolder)
        If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar) Then sBase &= IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads the DirectoryConfig row whose type is the Param entry 'DIRECTORY_TYPE' /
    ''' 'CONSIGNMENT_PHOTO', and uses the first row only. Returns an empty string when nothing is
    ''' configured or the query fails, and both callers then do nothing.
    ''' </summary>
    Public Function GetConsignmentPhotoDirectoryPath(ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        Dim sResult As String = ""

        sSQL = "SELECT DirectoryPath from DirectoryConfig Where DirectoryTypeID = (select ID from Param where Param = 'DIRECTORY_TYPE' and Code = 'CONSIGNMENT_PHOTO')"

        With typConnection.dbcConnector
            dtsDataset = .GetDataSet(sSQL)

            Select Case .DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    sResult = dtsDataset.Tables(0).Rows(0)("DirectoryPath").ToString
                    ' Callers join folder and file name by plain concatenation, so exactly one
                    ' backslash is needed. 'D:\Photos\\' becomes 'D:\Photos\'.
                    sResult = sResult.TrimEnd("\"c) & "\" 'remove any trailing slashes then add just one at the end

                Case TrueFalseErrorType.True
                ' nothing to do

                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
            End Select
        End With


        Return sResult
    End Function

    ''' <summary>
    ''' Raised from Finally, so subscribers are told about every call, including early exits and
    ''' failures.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler
    ''' <summary>
    ''' Each queued row gets its own transaction: a touch update, the image file write, an insert
    ''' guarded on PDAUID, deletion of the queue row, then a commit. Rows committed before a failure
    ''' stay committed. A rolled-back row stays queued for a later run.
    ''' </summary>
    Public Sub ProcessPDAConsignmentPhotoQueue(ByVal typConnection As IConnectionVars)
        Dim flag As Boolean = False
        Dim sSQL As String = ""
        Dim dtsResult As DataSet
        Dim lngCurrentUserID As Long
        Dim lngUserID As Long
        Dim lngConsignmentID As Long = 0
        Dim lngTransportPackageID As Long = 0
        Dim lngEventTypeID As Long = 0
        Dim ConsignmentPhotoDirectoryPath As String
        Dim lConsignmentPhotoQueue As List(Of structConsignmentPhotoQueue)
        Try
            Dim sPDARecordID As String = ""
            Dim lstRecordIDs As New List(Of Long)
            Dim lstConsignmentIDs As New List(Of Long)
            Dim lstTransportPackageIDs As New List(Of Long)
            lngCurrentUserID = typConnection.chlHandler.UserID
            lngUserID = 0
            typConnection.dbcConnector.ClearErrorException()

            ConsignmentPhotoDirectoryPath = GetConsignmentPhotoDirectoryPath(typConnection)

            ' Exit Sub still passes through Finally, which restores the user and raises
            ' ProcessingComplete.
            If String.IsNullOrEmpty(ConsignmentPhotoDirectoryPath) Then
                Exit Sub
            End If

            lConsignmentPhotoQueue = New List(Of structConsignmentPhotoQueue)

            sSQL = "EXEC dbo.[PDA_ConsignmentPhotos_GetPhotoQueue] "
            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)
            'check if there are records to process
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)

                ' An empty queue counts as success; the consolidation loop then has nothing to
                ' visit.
                Case TrueFalseErrorType.True
                    'there is nothing left to do.
                    flag = True

                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    sPDARecordID = ""

                    For Each row As DataRow In dtsResult.Tables(0).Rows

                        sPDARecordID = row("PDAUID")

                        lngUserID = row("LastUserID")
                        lngConsignmentID = row("ConsignmentID")
                        lngTransportPackageID = row("TransportPackageID")
                        lngEventTypeID = row("EventTypeID")
                        ' A zero LastUserID leaves the previously set user in place for this row.
                        If lngUserID > 0 Then
                            typConnection.chlHandler.UserID = lngUserID
                        End If

                        ' If a transaction cannot start, the whole run ends and this row and all
                        ' later rows stay queued.
                        flag = typConnection.dbcConnector.BeginTransaction
                        If flag = False Then Exit Sub

                        'dummy SQL to keep the transaction active
                        sSQL = "UPDATE PDA_ConsignmentPhotoQueue SET PDAUID = PDAUID where id = " & row("ID")
                        flag = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not flag Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        Dim newPhotoQueue As New structConsignmentPhotoQueue With {.ConsignmentID = lngConsignmentID, .TransportPackageID = lngTransportPackageID, .EventTypeID = lngEventTypeID}
                        ' Gathers each distinct ConsignmentID, TransportPackageID and EventTypeID
                        ' combination for the consolidation step.
                        If Not lConsignmentPhotoQueue.Any(Function(x) (x.ConsignmentID = lngConsignmentID) And (x.TransportPackageID = lngTransportPackageID) And (x.EventTypeID = lngEventTypeID)) Then 'only once per combination
                            lConsignmentPhotoQueue.Add(newPhotoQueue)
                        End If

                        ' For example, 'D:\Photos\' and 'ABC123' give 'D:\Photos\ABC123.jpeg'.
                        ' This full path is what the FileName column receives.
                        Dim sFileName As String = ConsignmentPhotoDirectoryPath + row("FileName") + ".jpeg"
                        ' A null or non-binary FileContent gives Nothing here. No file is written,
                        ' but the record is still inserted and dequeued.
                        Dim bytFileContent As Byte() = TryCast(row("FileContent"), Byte())

                        'ensure the path is correct
                        If Not (IO.Directory.Exists(ConsignmentPhotoDirectoryPath) OrElse (IO.Directory.CreateDirectory(ConsignmentPhotoDirectoryPath)).Exists) Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If
                        ' The file is written before the insert. If a later step rolls back, the
                        ' file stays on disk and the row stays queued, and the next run deletes
                        ' and rewrites the file.
                        If bytFileContent IsNot Nothing AndAlso IsPathInsideFolder(ConsignmentPhotoDirectoryPath, sFileName) Then
                            If IO.File.Exists(sFileName) Then
                                IO.File.Delete(sFileName)
                            End If

                            Using ms = New System.IO.MemoryStream(bytFileContent)
                                Using fileBit As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                                    fileBit.Save(sFileName)
                                End Using
                            End Using
                            'May need to log if a file is not able to be saved
                        End If

                        ' NOT EXISTS on PDAUID stops a rerun from copying the same row twice. The
                        ' INSERT names no columns, so it relies on the table's insertable columns
                        ' following this select order.
                        sSQL = "If Not EXISTS (Select ID FROM TMS_ConsignmentPhotos WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDARecordID) & ") " + vbCrLf +
                               "BEGIN " + vbCrLf +
                               " INSERT INTO TMS_ConsignmentPhotos " + vbCrLf +
                               " Select PDAUID, ConsignmentID, EventTypeID, " +
                                    typConnection.dbcConnector.Str2SQL(sFileName) + " as FileName, Latitude, Longitude, LastUpdated, LastUserID " + vbCrLf +
                               " FROM PDA_ConsignmentPhotoQueue WHERE PDAUID = " + typConnection.dbcConnector.Str2SQL(sPDARecordID) + vbCrLf +
                               "END " + vbCrLf

                        'load raw data to the new table TMS_ConsignmentPhoto
                        flag = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If flag = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If


                        'all is well, carry on the data cleansing
                        'delete
                        sSQL = "DELETE FROM PDA_ConsignmentPhotoQueue WHERE PDAUID = " + typConnection.dbcConnector.Str2SQL(sPDARecordID)
                        ' Deleting inside the same transaction means a row leaves the queue only
                        ' together with its inserted record.
                        flag = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If flag = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        If flag Then
                            flag = typConnection.dbcConnector.CommitTransaction()
                        End If

                        ' A failed commit is logged but does not end the run, unlike the earlier
                        ' failures; processing moves on to the next row.
                        If flag = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                    Next row

            End Select

            ' flag holds only the last row's outcome, so consolidation runs when the queue was
            ' empty or the last row committed. Any Exit Sub skips it. TransportPackageID is not
            ' passed, so combinations that differ only in package make identical calls.
            If flag = True Then
                For Each consignmentPhoto In lConsignmentPhotoQueue
                    If ((consignmentPhoto.ConsignmentID > 0) AndAlso (Not typConnection.dbcConnector.ExecSQL(String.Format("EXEC [dbo].[PDA_ConsignmentPhotos_CreateConsolidatedRecords] {0}, {1} ",
                                                                                                                            consignmentPhoto.ConsignmentID, consignmentPhoto.EventTypeID)))) Then
                        If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' A row's open transaction is rolled back, so the row stays queued for the next run.
            If typConnection IsNot Nothing AndAlso typConnection.dbcConnector IsNot Nothing AndAlso typConnection.dbcConnector.IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            ' When chlHandler cannot be used, the error goes to the Windows Application event log
            ' under source "LANTAVIA".
            If (typConnection Is Nothing) OrElse (typConnection.chlHandler Is Nothing) Then 'chlHandler may be unuseable
                Dim sErrorMsg As String = ""

                sErrorMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf &
                    My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection Is Nothing Then
                    sErrorMsg &= " is nothing "
                Else
                    sErrorMsg &= " is not nothing "
                End If
                sErrorMsg &= String.Format(", error received is: {0}{1}", System.Environment.NewLine, ex.ToString)

                If Not EventLog.SourceExists("LANTAVIA") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If

                Dim writeToLog As New EventLog("Application", ".", "LANTAVIA")
                writeToLog.WriteEntry(sErrorMsg, EventLogEntryType.Error)

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            End If

        Finally
            ' Puts back the caller's user saved before the loop, on every exit path.
            If typConnection IsNot Nothing AndAlso typConnection.chlHandler IsNot Nothing Then
                typConnection.chlHandler.UserID = lngCurrentUserID
            End If
            RaiseEvent ProcessingComplete(Me, New EventArgs) 'just to ensure that the update is complete notification is done

        End Try

    End Sub

End Class
