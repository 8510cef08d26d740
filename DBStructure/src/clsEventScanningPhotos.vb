' Reads and writes photo records taken during event scanning, and moves queued photos from
' handheld devices into stored image files and records. The shared methods build the SELECT and
' DELETE text for the EventScanningPhotos table and turn a query result into a list of photo
' entities. ProcessPDAEventScanningPhotoQueue is the queue path. It finds the configured photo
' folder and selects queued rows that have a matching barcode scan log entry. Then, one row per
' transaction, it writes the image to disk, inserts the photo record and deletes the queue row. It
' switches the handler's user for each row, restores the user at the end and raises
' ProcessingComplete.
Imports System.Data
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.IO

Public Class clsEventScanningPhotos


    ''' <summary>
    ''' sSearchClause is appended as it stands after the wrapped SELECT, so it must begin with its
    ''' own keyword, such as " WHERE ...". The list is empty when there are no rows or when the
    ''' query fails.
    ''' </summary>
    Public Shared Function GetEventScanningPhotos(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_EventScanningPhotos)
        Dim lstEventScanningPhotos As New List(Of cls_EventScanningPhotos)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_EventScanningPhoto(typConnection, sSearchClause)
            Dim dtsFields As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty gives three outcomes. An empty result returns the empty list
            ' unchanged, and an error is reported instead of being thrown.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    lstEventScanningPhotos = Populate_EventScanningPhotos(dtsFields, typConnection)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstEventScanningPhotos
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds one entity per row of the first table. An exception part-way through, such as a
    ''' DBNull in a directly assigned column, is reported, and the rows added before it are still
    ''' returned.
    ''' </summary>
    Public Shared Function Populate_EventScanningPhotos(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_EventScanningPhotos)
        Populate_EventScanningPhotos = New List(Of cls_EventScanningPhotos)

        Dim tfeEmpty As TrueFalseErrorType

        Try
            tfeEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tfeEmpty
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each drwrow As DataRow In dtsDataset.Tables(0).Rows
                        Dim PopulateEventScanningPhoto As New cls_EventScanningPhotos
                        PopulateEventScanningPhoto.ID = drwrow.Item("ID")
                        PopulateEventScanningPhoto.ConsignmentID = drwrow.Item("ConsignmentID")
                        PopulateEventScanningPhoto.ManifestID = drwrow.Item("ManifestID")
                        PopulateEventScanningPhoto.CNItemLineID = drwrow.Item("CNItemLineID")
                        ' A null barcode becomes an empty string, so the entity never holds DBNull
                        ' here.
                        If Not IsDBNull(drwrow.Item("Barcode")) Then
                            PopulateEventScanningPhoto.Barcode = drwrow.Item("Barcode")
                        Else
                            PopulateEventScanningPhoto.Barcode = ""
                        End If
                        PopulateEventScanningPhoto.ScanActionID = CInt(drwrow.Item("ScanActionID"))
                        ' ToString turns a DBNull file name into an empty string instead of
                        ' throwing.
                        PopulateEventScanningPhoto.FileName = drwrow.Item("FileName").ToString

                        PopulateEventScanningPhoto.Latitude = drwrow.Item("Latitude")
                        PopulateEventScanningPhoto.Longitude = drwrow.Item("Longitude")
                        ' Null audit columns are skipped, so these properties keep the entity's
                        ' defaults.
                        If Not IsDBNull(drwrow.Item("LastUpdated")) Then
                            PopulateEventScanningPhoto.LastUpdated = drwrow.Item("LastUpdated")
                        End If
                        If Not IsDBNull(drwrow.Item("LastUserID")) Then
                            PopulateEventScanningPhoto.LastUserID = drwrow.Item("LastUserID")
                        End If
                        Populate_EventScanningPhotos.Add(PopulateEventScanningPhoto)
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The connector error is cleared after it is reported, so the same failure is
                    ' not reported again by a later caller.
                    typConnection.dbcConnector.ClearErrorException()
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID only. A photo with ID 42 gives " DELETE FROM [EventScanningPhotos]  WHERE
    ''' [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_EventScanningPhoto(typPhoto As cls_EventScanningPhotos, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_EventScanningPhoto = ""
        Try
            GetSQL_Delete_EventScanningPhoto = " DELETE FROM [EventScanningPhotos] "
            GetSQL_Delete_EventScanningPhoto += " WHERE "
            GetSQL_Delete_EventScanningPhoto += " [ID] = " & typPhoto.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The inner SELECT is wrapped in a derived table that has the table's own name. A caller's
    ''' condition can then use bare column names, e.g. " WHERE [ConsignmentID] = 10". With no
    ''' condition, every photo row is returned.
    ''' </summary>
    Public Shared Function GetSQL_EventScanningPhoto(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_EventScanningPhoto = ""
        Try
            GetSQL_EventScanningPhoto = " SELECT "
            GetSQL_EventScanningPhoto += " * FROM ( SELECT " & vbCrLf
            GetSQL_EventScanningPhoto += "  Photo.[ID] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[PDAUID] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[ConsignmentID] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[ManifestID] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[CNItemLineID] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[Barcode] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[ScanActionID] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[FileName] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[Latitude] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[Longitude] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[LastUpdated] " & vbCrLf
            GetSQL_EventScanningPhoto += ", Photo.[LastUserID] " & vbCrLf
            GetSQL_EventScanningPhoto += "  FROM [EventScanningPhotos] Photo " & vbCrLf
            GetSQL_EventScanningPhoto += "  ) AS [EventScanningPhotos] "
            GetSQL_EventScanningPhoto += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the folder configured for the EVENTSCANNING_PHOTO directory type from the first
    ''' matching row. It returns the folder with exactly one trailing backslash: "D:\Photos\\" and
    ''' "D:\Photos" both become "D:\Photos\". It returns an empty string when nothing is configured
    ''' or the query fails.
    ''' </summary>
    Public Function GetEventScanningPhotoDirectoryPath(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Dim dtsFields As DataSet
        Dim sFileDirectory As String = ""

        sSQL = "SELECT DirectoryPath from DirectoryConfig Where DirectoryTypeID = (select ID from Param where Param = 'DIRECTORY_TYPE' and Code = 'EVENTSCANNING_PHOTO')"
        With typConnection.dbcConnector
            dtsFields = .GetDataSet(sSQL)
            Select Case .DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.True
                    'Do Nothing 
                Case TrueFalseErrorType.False
                    sFileDirectory = dtsFields.Tables(0).Rows(0).Item("DirectoryPath").ToString
                    sFileDirectory = sFileDirectory.TrimEnd("\") & "\"
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    'Do Nothing.
            End Select
        End With

        Return sFileDirectory
    End Function

    ''' <summary>
    ''' Both paths are made absolute first, which resolves ".." segments. A separator is then
    ''' appended to the base, so "C:\Photos2\a.jpeg" is not taken as inside "C:\Photos". The
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideDirectory(ByVal sFilePath As String, ByVal sBaseDirectory As String) As Boolean
        Dim sBase As String = Path.GetFullPath(sBaseDirectory)
        If Not sBase.EndsWith(Path.DirectorySeparatorChar) Then sBase &= Path.DirectorySeparatorChar
        Return Path.GetFullPath(sFilePath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Raised from the Finally block, so it fires once per run on every path: early exits, errors
    ''' and normal completion.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler
    Public Sub ProcessPDAEventScanningPhotoQueue(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim bOK As Boolean = False
        Dim iCurrentUserID As Long
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            ' Kept because rows switch the handler's UserID to the row's user. It is put back
            ' at every exit.
            iCurrentUserID = typConnection.chlHandler.UserID

            Dim sLastUserID As String = 0

            Dim lngScanActionLogID As Long = 0

            Dim sDirectoryPath As String

            typConnection.dbcConnector.ClearErrorException()
            ' Clears any earlier connector error so that it cannot be reported as if this run had
            ' caused it.
            sDirectoryPath = GetEventScanningPhotoDirectoryPath(typConnection)

            ' With no configured folder, no queue rows are touched. The Finally block still
            ' restores the user and raises the event.
            If String.IsNullOrEmpty(sDirectoryPath) Then

                Exit Sub
            End If

            ' Maps the queue's scan action code, which matches Param.NumField1, to the Param row
            ' ID. Only rows whose scan has a BarcodeScanLog entry with the same action, manifest,
            ' consignment and barcode are selected. Rows without one stay queued for a later run.
            sSQL = " SELECT POQ.*, P_ScanAction.ID as ParamScanActionID FROM PDA_EventScanningPhotoQueue POQ " & vbCrLf
            sSQL += " INNER JOIN [Param] as P_ScanAction ON P_ScanAction.NumField1 = POQ.ScanActionID " & vbCrLf
            sSQL += " AND P_ScanAction.[Param]='BARCODE_SCAN_ACTION' " & vbCrLf
            sSQL += " WHERE EXISTS (SELECT ID FROM BarcodeScanLog " & vbCrLf
            sSQL += " WHERE ScanActionID = P_ScanAction.ID " & vbCrLf
            sSQL += " And ManifestID = POQ.ManifestID " & vbCrLf
            sSQL += " AND ConsignmentID = POQ.ConsignmentID " & vbCrLf
            sSQL += " AND Barcode = POQ.Barcode) "

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'no rows. no need to do anything. 
                    bOK = True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'not much can be done.
                Case TrueFalseErrorType.False
                    Dim sPDAUID As String = ""
                    For Each drwrow As DataRow In dtsDataset.Tables(0).Rows
                        sPDAUID = drwrow.Item("PDAUID")
                        ' Check if files already been accepted into EventScanningPhotos
                        ' If so, just delete the queue items.
                        sLastUserID = drwrow.Item("LastUserID")
                        ' This Param row ID, not the queue's own code, is what gets stored as the
                        ' photo's ScanActionID in the insert below.
                        lngScanActionLogID = drwrow.Item("ParamScanActionID")

                        If sLastUserID > 0 Then
                            ' The writes for this row are then made as the row's user. sLastUserID
                            ' is reset to "0" at the end of each row.
                            typConnection.chlHandler.UserID = sLastUserID
                        End If

                        ' Each row gets its own transaction. If a transaction cannot be started,
                        ' the whole run ends, and the remaining rows stay queued.
                        bOK = typConnection.dbcConnector.BeginTransaction()
                        If bOK = False Then
                            Exit Sub
                        End If

                        ' A no-op update inside the transaction makes it hold a write lock on the
                        ' queue row while the file and insert work is done.
                        sSQL = "UPDATE PDA_EventScanningPhotoQueue SET PDAUID = PDAUID where id = " & drwrow.Item("ID")
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If bOK = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        'Save the file to the server Directory

                        Dim serverFileName As String = sDirectoryPath + drwrow.Item("FileName") + ".jpeg"
                        ' A file name that resolves outside the photo folder, such as one
                        ' containing "..\", gets no file. Its transaction is rolled back, the row
                        ' stays queued, and the loop moves to the next row.
                        If Not IsInsideDirectory(serverFileName, sDirectoryPath) Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Continue For
                        End If
                        ' TryCast gives Nothing for DBNull or non-byte content. The record is then
                        ' still inserted and the queue row deleted, but no file is written.
                        Dim fileBinaryContent As Byte() = TryCast(drwrow.Item("FileContent"), Byte())
                        If Not Directory.Exists(sDirectoryPath) Then
                            If Not Directory.CreateDirectory(sDirectoryPath).Exists Then
                                'Cannot create directory. no need to do anything. 
                                typConnection.dbcConnector.RollbackTransaction()
                                Exit Sub
                            End If
                        End If
                        If fileBinaryContent IsNot Nothing Then
                            ' An existing file with the same name is replaced. Content that does
                            ' not decode as an image throws in FromStream, and the outer Catch
                            ' rolls back and ends the run.
                            If File.Exists(serverFileName) Then File.Delete(serverFileName)
                            'Write to server physical directory
                            Using stream As Stream = New MemoryStream(fileBinaryContent)
                                Using imgPhoto As System.Drawing.Image = System.Drawing.Image.FromStream(stream)
                                    imgPhoto.Save(serverFileName)
                                End Using
                            End Using

                        End If
                        ' The PDAUID guard makes a retry harmless when the photo was already
                        ' accepted: the insert is skipped, and the delete below still clears the
                        ' queue. The stored FileName is the full server path.
                        sSQL = "IF NOT EXISTS (SELECT ID FROM EventScanningPhotos WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID) & ") " & vbCrLf
                        sSQL += "BEGIN " & vbCrLf
                        sSQL += " INSERT INTO EventScanningPhotos " & vbCrLf
                        ' The INSERT has no column list, so the selected columns must stay in the
                        ' same order as the columns of EventScanningPhotos.
                        sSQL += " SELECT PDAUID, ConsignmentID, ManifestID, CNItemLineID, Barcode, " & lngScanActionLogID.ToString & ", " & typConnection.dbcConnector.Str2SQL(serverFileName) & " as FileName, Latitude, Longitude, LastUpdated, LastUserID " & vbCrLf
                        sSQL += " FROM PDA_EventScanningPhotoQueue WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbCrLf
                        sSQL += "END " & vbCrLf
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If bOK = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        ' Removes every queue row that has this PDAUID, not only the row being
                        ' processed.
                        sSQL = "DELETE FROM PDA_EventScanningPhotoQueue WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID)
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If bOK = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        ' A failed commit is rolled back and reported, but unlike the earlier
                        ' failures the loop goes on to the next row.
                        If bOK = True Then
                            bOK = typConnection.dbcConnector.CommitTransaction()
                        End If
                        If bOK = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                        sLastUserID = "0"

                        drwrow = Nothing
                    Next
            End Select

        Catch ex As Exception
            ' A row's open transaction is rolled back, so the row stays queued for the next run.
            If typConnection IsNot Nothing AndAlso typConnection.dbcConnector IsNot Nothing AndAlso typConnection.dbcConnector.IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            ' With no handler to report through, writes to the Windows Application event log under
            ' source "LANTAVIA", registering that source on first use.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim sDetailedMessage As String = ""
                ' The message records the method, the application folder and whether typConnection
                ' itself was null, followed by the full exception text.
                sDetailedMessage = System.Reflection.MethodBase.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sDetailedMessage += " is not nothing "
                Else
                    sDetailedMessage += " is nothing "
                End If
                sDetailedMessage += $", error received is: {Environment.NewLine}{ex.ToString()}"

                If Not EventLog.SourceExists("LANTAVIA", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))
                End If
                Dim Log As New EventLog("Application", ".", "LANTAVIA")
                Log.WriteEntry(sDetailedMessage, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        Finally
            ' Guarded so that the Finally block cannot throw when the connection or handler is
            ' missing.
            If typConnection IsNot Nothing AndAlso typConnection.chlHandler IsNot Nothing Then
                typConnection.chlHandler.UserID = iCurrentUserID
            End If
            ' The event carries no result, so listeners cannot tell from it whether the run
            ' succeeded.
            RaiseEvent ProcessingComplete(Me, New EventArgs())
        End Try
    End Sub


End Class
