' Copies stock order photo rows from the database into entity lists, builds the SELECT and DELETE
' text for the StockOrderPhoto table, and moves uploaded photos from the ServerStockOrderPhoto
' staging table into a photo folder and into StockOrderPhoto. GetStockOrderPhotos builds its query
' with GetSQL_StockOrderPhoto, runs it, and passes the dataset to Populate_StockOrderPhotos.
' ProcessServerStockOrderPhotos gets the folder from GetStockOrderPhotoDirectoryPath. It then
' handles each staged row in its own transaction: it writes the image file, inserts the row once
' per PDAUID, and deletes the staged row. While it runs it switches the shared handler's UserID.
' Errors go to the handler's Err_Handler, and the caller gets an empty or partial result.
Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.IO
Imports System.Drawing

Public Class clsStockOrderPhotos

    ''' <summary>
    ''' sSearchClause is appended as it stands after the derived table, so it must be a complete
    ''' clause such as " WHERE StockOrderID = 5". An empty clause returns every photo, and a query
    ''' with no rows or with an error returns an empty list.
    ''' </summary>
    Public Shared Function GetStockOrderPhotos(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_StockOrderPhoto)

        GetStockOrderPhotos = New List(Of cls_StockOrderPhoto)

        Try

            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            sSQL = GetSQL_StockOrderPhoto(typConnection, sSearchClause)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' False (rows found) reads the rows. True (no rows) adds nothing, so the list stays
            ' empty. Error reports the exception stored on the connector.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False

                    GetStockOrderPhotos = Populate_StockOrderPhotos(dtsDataset, typConnection)

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' The function variable is created before the loop, so an exception on a row returns the rows
    ''' added before that row, and the exception is reported.
    ''' </summary>
    Public Shared Function Populate_StockOrderPhotos(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_StockOrderPhoto)

        Populate_StockOrderPhotos = New List(Of cls_StockOrderPhoto)

        Try

            ' This method is public and may be given any dataset, so it checks for rows again
            ' instead of relying on GetStockOrderPhotos.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows

                        Dim typStockOrderPhoto As New cls_StockOrderPhoto

                        ' ID, StockOrderID, StockOrderLineID and StockOrderAnswerID are assigned
                        ' directly, so a DBNull in any of them throws and ends the loop in the
                        ' Catch.
                        typStockOrderPhoto.ID = drRow("ID")
                        typStockOrderPhoto.StockOrderID = drRow("StockOrderID")
                        typStockOrderPhoto.StockOrderLineID = drRow("StockOrderLineID")
                        typStockOrderPhoto.FileName = drRow("FileName").ToString
                        ' LastUpdated and LastUserID may be null in the data, and a null leaves
                        ' the entity's default value in place.
                        If IsDBNull(drRow("LastUpdated")) = False Then typStockOrderPhoto.LastUpdated = drRow("LastUpdated")
                        If IsDBNull(drRow("LastUserID")) = False Then typStockOrderPhoto.LastUserID = drRow("LastUserID")
                        typStockOrderPhoto.StockOrderAnswerID = drRow("StockOrderAnswerID")

                        Populate_StockOrderPhotos.Add(typStockOrderPhoto)

                    Next

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    typConnection.dbcConnector.ClearErrorException()

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Deletes by ID only. For ID 42 the text is " DELETE FROM [StockOrderPhoto]  WHERE  [ID] =
    ''' 42". If building the text throws, the result is an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockOrderPhoto(ByVal typStockOrderPhoto As cls_StockOrderPhoto, ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_StockOrderPhoto = ""

        Try

            GetSQL_Delete_StockOrderPhoto = " DELETE FROM [StockOrderPhoto] "
            GetSQL_Delete_StockOrderPhoto &= " WHERE "

            GetSQL_Delete_StockOrderPhoto &= " [ID] = " & typStockOrderPhoto.ID

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' The inner SELECT is wrapped in a derived table named [StockOrderPhoto], so sCondition can
    ''' filter or sort on these output columns as if it were the table itself. PDAUID is selected
    ''' here but Populate_StockOrderPhotos does not read it.
    ''' </summary>
    Public Shared Function GetSQL_StockOrderPhoto(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_StockOrderPhoto = ""

        Try

            GetSQL_StockOrderPhoto = " SELECT "

            GetSQL_StockOrderPhoto &= " * FROM ( SELECT " & vbNewLine
            GetSQL_StockOrderPhoto &= "  Photo.[ID] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[PDAUID] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[StockOrderID] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[StockOrderLineID] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[FileName] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[LastUpdated] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[LastUserID] " & vbNewLine
            GetSQL_StockOrderPhoto &= ", Photo.[StockOrderAnswerID] " & vbNewLine


            GetSQL_StockOrderPhoto &= "  FROM [StockOrderPhoto] Photo " & vbNewLine
            GetSQL_StockOrderPhoto &= "  ) AS [StockOrderPhoto] "
            GetSQL_StockOrderPhoto &= sCondition

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Reads the first DirectoryConfig row whose type is the Param row with Param DIRECTORY_TYPE
    ''' and Code STOCKORDER_PHOTO. No row or an error returns "", and the caller treats "" as a
    ''' reason to stop.
    ''' </summary>
    Public Shared Function GetStockOrderPhotoDirectoryPath(ByVal typConnection As IConnectionVars) As String
        Dim sSQL, sPath As String
        sSQL = ""
        sPath = ""

        sSQL = "SELECT DirectoryPath from DirectoryConfig Where DirectoryTypeID = (select ID from Param where Param = 'DIRECTORY_TYPE' and Code = 'STOCKORDER_PHOTO')"

        With typConnection.dbcConnector
            Dim dtsData As DataSet = .GetDataSet(sSQL)
            Select Case .DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' "D:\Photos\\" and "D:\Photos" both become "D:\Photos\". A blank
                    ' DirectoryPath becomes "\", which is not empty, so the caller goes on.
                    sPath = dtsData.Tables(0).Rows(0)("DirectoryPath").ToString()

                    ' Make sure the path ends with a single backslash
                    sPath = sPath.TrimEnd("\"c) & "\"
            End Select
        End With

        Return sPath
    End Function
    ''' <summary>
    ''' Each staged row is committed on its own. A failure before the commit stops the whole run and
    ''' leaves this row and the later rows staged for the next run, while rows committed earlier
    ''' stay moved.
    ''' </summary>
    Public Shared Sub ProcessServerStockOrderPhotos(ByVal typConnection As IConnectionVars)
        Dim bTransResult As Boolean = False
        Dim lCurrentUserID As Long
        Try
            Dim sSQL As String = ""
            Dim astrVehicleStockIDs As List(Of Long) = New List(Of Long)
            Dim alngVehicleStockIDsWithSerialNumbers As New List(Of Long)
            Dim PhotoDirectory As String
            Dim dtsLocal As DataSet

            Dim alngPDAStockIDsWithSerialNumbers As New List(Of Long)
            lCurrentUserID = typConnection.chlHandler.UserID
            Dim sLastUserID As String = 0

            ' Clears any earlier connector error, so that the GetErrorException check after a
            ' failed commit reports only this run's error.
            typConnection.dbcConnector.ClearErrorException()

            PhotoDirectory = GetStockOrderPhotoDirectoryPath(typConnection)
            ' With no folder configured, nothing is processed and every staged row is left as it
            ' is.
            If String.IsNullOrEmpty(PhotoDirectory) Then Exit Sub

            ' extract records from server not yet exported
            sSQL = "SELECT * FROM ServerStockOrderPhoto" & vbNewLine
            dtsLocal = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLocal)
                Case TrueFalseErrorType.True
                    bTransResult = True

                Case TrueFalseErrorType.False
                    Dim Picture As String = ""
                    For Each row As DataRow In dtsLocal.Tables(0).Rows
                        ' PDAUID is the key for the insert-once check, for the staged-row delete
                        ' and for the file name.
                        Picture = row("PDAUID")
                        sLastUserID = If(IsDBNull(row("LastUserID")), "0", row("LastUserID").ToString)
                        ' Only a positive LastUserID replaces the current user, so the
                        ' inserted and deleted rows are attributed to the uploader. Zero or
                        ' negative keeps the caller's user, and so does a null. The caller's
                        ' user is put back at every exit.
                        If CDbl(sLastUserID) > 0 Then
                            typConnection.chlHandler.UserID = sLastUserID
                        End If
                        ' A new transaction per row means a rollback undoes only this row's
                        ' statements.
                        bTransResult = typConnection.dbcConnector.BeginTransaction()
                        If bTransResult = False Then Exit Sub
                        ' The update writes the row back to itself inside the transaction, so the
                        ' staged row is locked until commit or rollback. If it fails, the run
                        ' stops.
                        sSQL = "UPDATE ServerStockOrderPhoto SET PDAUID = PDAUID where id = " & row("ID")
                        bTransResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If bTransResult = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If
                        ' For folder "D:\Photos\", StockOrderID 17 and PDAUID "AB12" the path is
                        ' "D:\Photos\SO-17-AB12.jpeg". The same order and PDAUID always give the
                        ' same name.
                        Dim Path As String = PhotoDirectory + "SO-" + row("StockOrderID").ToString + "-" + row("PDAUID") + ".jpeg"
                        ' TryCast yields Nothing when PhotoData is DBNull or is not a byte array.
                        ' No file is then written, but the row is still copied with this path and
                        ' the staged row is still deleted.
                        Dim picBytes As Byte() = TryCast(row("PhotoData"), Byte())

                        ' The folder is created on first use. If it still does not exist, the
                        ' row is rolled back and the run stops.
                        If Not Directory.Exists(PhotoDirectory) Then
                            If Not Directory.CreateDirectory(PhotoDirectory).Exists Then
                                typConnection.dbcConnector.RollbackTransaction()
                                Exit Sub
                            End If
                        End If

                        ' Bytes that do not decode as an image throw here. The Catch rolls back
                        ' the open transaction, and the row stays staged.
                        If picBytes IsNot Nothing Then
                            ' Write file to specified directory
                            If File.Exists(Path) Then
                                ' Removing the old file first lets a reprocessed PDAUID replace
                                ' the earlier image on disk.
                                File.Delete(Path)
                            End If

                            Using ms As Stream = New MemoryStream(picBytes)
                                ' The memory stream has to stay open while the image is in use, so
                                ' the Using blocks are nested and the stream is disposed after the
                                ' image.
                                Using Photo As Image = Image.FromStream(ms)
                                    Photo.Save(Path)
                                End Using
                            End Using
                        End If

                        ' Only copy records in first time!
                        sSQL = "IF NOT EXISTS (SELECT ID FROM StockOrderPhoto WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(Picture) & ") " & vbNewLine &
                                 "BEGIN " & vbNewLine &
                                 " INSERT INTO StockOrderPhoto " & vbNewLine &
                                 " SELECT PDAUID, StockOrderID, StockOrderLineID, " & typConnection.dbcConnector.Str2SQL(Path) & " as FileName, LastUpdated, LastUserID, StockOrderAnswerID " & vbNewLine &
                                 " FROM ServerStockOrderPhoto WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(Picture) & vbNewLine &
                                 "END " & vbNewLine

                        ' Copy OR update serial number records
                        bTransResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        ' The INSERT names no columns, so the selected values fill
                        ' StockOrderPhoto's columns by position. If a row with this PDAUID already
                        ' exists, nothing is inserted, but the file is still rewritten and the
                        ' staged row is still removed.
                        If bTransResult = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        ' Remove server records!
                        sSQL = "DELETE FROM ServerStockOrderPhoto WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(Picture)
                        ' The staged row is deleted in the same transaction as the copy, so it
                        ' disappears only when the copy commits with it.
                        bTransResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If bTransResult = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Exit Sub
                        End If

                        ' Any earlier failure has already exited, so at this point only the result
                        ' of CommitTransaction decides the outcome.
                        If bTransResult Then
                            ' stock updates appear successfull - commit transaction
                            bTransResult = typConnection.dbcConnector.CommitTransaction
                        End If

                        ' A failed commit rolls back and reports the error. Unlike the earlier
                        ' failures, it does not exit, so the loop goes on with the next staged
                        ' row.
                        If bTransResult = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                    Next

            End Select

        Catch ex As Exception
            ' A row's open transaction is rolled back, so the row stays for the next run.
            If typConnection IsNot Nothing AndAlso typConnection.dbcConnector IsNot Nothing AndAlso typConnection.dbcConnector.IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()

            ' Without a handler the error cannot be shown, so it goes to the Windows
            ' Application event log under the source "LANTAVIA". The source is registered on first
            ' use.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim sMessage As String = ""
                ' The message holds the method name, the application folder and whether
                ' typConnection itself was present, followed by the full exception text.
                sMessage = MethodBase.GetCurrentMethod().Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sMessage &= " is not nothing "
                Else
                    sMessage &= " is nothing "
                End If
                sMessage &= $", error received is: {Environment.NewLine}{ex.ToString()}"

                ' typConnection is nothing, therefore we cannot display the error on the screen
                ' save error into the event log
                If System.Diagnostics.EventLog.SourceExists("LANTAVIA", ".") = False Then
                    System.Diagnostics.EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData("LANTAVIA", "Application"))
                End If

                Dim log As New System.Diagnostics.EventLog("Application", ".", "LANTAVIA")
                log.WriteEntry(sMessage, EventLogEntryType.Error)
                Exit Sub
            End If

            ' With a handler present, the error is shown through it like every other failure in
            ' this class.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        Finally
            ' The caller's user is put back at every exit, not only after the loop.
            If typConnection IsNot Nothing AndAlso typConnection.chlHandler IsNot Nothing Then
                typConnection.chlHandler.UserID = lCurrentUserID
            End If
        End Try

    End Sub

End Class
