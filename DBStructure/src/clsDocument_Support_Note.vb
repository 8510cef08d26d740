' Maps rows of the Document_Support_Note table to cls_Document_Support_Note objects, and moves the
' note documents to and from a storage web API. Reads build a SELECT text, run it through the
' connection's dbcConnector, and hand the first row to Populate_Document_Support_Note. Saves pair
' each public Insert, Update or Delete method with a GetSQL_ builder whose text is run by ExecSQL.
' Every method catches its own exceptions, reports them through the connection's chlHandler and
' returns a fallback value. The file methods share one APIHelper, call the DocumentStorage
' endpoints on the server IP and port held in sysInfo, and carry file bytes in a
' cls_FileStructure.
Imports System.IO
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Net.Http
Imports Newtonsoft.Json
Imports CommonLibrary
Imports LANTAVIA.Interfaces


Public Class clsDocument_Support_Note
    ''' <summary>
    ''' Single shared HTTP helper used by SaveRTFToServer, DeleteDocFromServer, LoadDocumentListRTF
    ''' and SaveRTFToLocalDisk for every request to the storage API.
    ''' </summary>
    Private Shared gcmlAPIHelper As New APIHelper

#Region "Populate Document_Support_Note provides the Document_Support_Note object with all the DB Values by SubmissionID"
    ''' <summary>
    ''' Copies one row of the first table into a new cls_Document_Support_Note; lRow picks the row
    ''' and defaults to 0, the first row. On an empty dataset or an IsEmpty error, the object comes
    ''' back with its default values untouched.
    ''' </summary>
    Friend Shared Function Populate_Document_Support_Note(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_Document_Support_Note

        Dim typDocument_Support_Note As New cls_Document_Support_Note

        Try
            ' The three-way result lets an empty result set be told apart from a failure inside
            ' the emptiness check; only the failure is reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_Has_Occurred        ' Error Has occured in IsEmpty method
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.Nothing_Found
                    ' Do nothing
                Case TrueFalseErrorType.Something_Found
                    ' Exists !
                    Dim row As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With typDocument_Support_Note
                        ' CLng on a DBNull ID, SupportNoteID or CreateByID throws, so the catch
                        ' reports it and the partly filled object is still returned.
                        .ID = CLng(row.Item("ID"))
                        .SupportNoteID = CLng(row.Item("SupportNoteID"))
                        .CreateByID = CLng(row.Item("CreateByID"))
                        ' CreateDate is the only column checked for DBNull; when it is null the
                        ' property keeps its default value.
                        If Not IsDBNull(row.Item("CreateDate")) Then .CreateDate = CDate(row.Item("CreateDate"))
                        ' ToString on a DBNull value yields an empty string, so a null path or
                        ' name becomes "" rather than failing.
                        .DocumentPath = row.Item("DocumentPath").ToString
                        .DocumentName = row.Item("DocumentName").ToString
                    End With


                    row = Nothing

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDocument_Support_Note

    End Function
#End Region

#Region "Retrieves the Document_Support_Note object "

#Region "Save procedures"
    ''' <summary>
    ''' Returns True only when ExecSQL reports success. Assigning False to the function name first
    ''' means an exception inside the Try leaves the result False.
    ''' </summary>
    Public Shared Function UpdateDocument_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        UpdateDocument_Support_Note = False

        Try
            Dim sSQL As String = ""

            ' If either text field is empty the builder returns "", and that empty text is still
            ' handed to ExecSQL, whose result decides the return value.
            sSQL = GetSQL_Update_Document_Support_Note(typDocument_Support_Note, typConnection)
            UpdateDocument_Support_Note = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateDocument_Support_Note = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Same flow as UpdateDocument_Support_Note, but with the INSERT text. ID and CreateDate are
    ''' not written, so they come from the database side.
    ''' </summary>
    Public Shared Function InsertDocument_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertDocument_Support_Note = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_Document_Support_Note(typDocument_Support_Note, typConnection)
            InsertDocument_Support_Note = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertDocument_Support_Note = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Uses a local flag instead of the function name, but the outcome matches Update and Insert:
    ''' False on a failed ExecSQL or on any exception.
    ''' </summary>
    Public Shared Function DeleteDocument_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim blReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_Document_Support_Note(typDocument_Support_Note, typConnection)
            blReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If blReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return blReturn

    End Function

#End Region

#Region "Generate SQL statements"
    ''' <summary>
    ''' Builds the INSERT text. DocumentPath and DocumentName must be non-empty, otherwise the error
    ''' is reported and "" is returned. For SupportNoteID 3, CreateByID 12, the VALUES part reads "(
    ''' 3, 12, &lt;path&gt;, &lt;name&gt; )", with both strings passed through Str2SQL.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_Document_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typDocument_Support_Note
                If .DocumentPath = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .DocumentName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [Document_Support_Note] "
                sSQL += " ( "
                sSQL += "  [SupportNoteID] "
                sSQL += ", [CreateByID] "
                sSQL += ", [DocumentPath] "
                sSQL += ", [DocumentName] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The numeric IDs are concatenated straight into the text, unquoted, while the two
                ' string fields go through Str2SQL.
                sSQL += "  " & .SupportNoteID
                sSQL += ", " & .CreateByID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DocumentName)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives a call to the LogCriticalError procedure, with
            ' this method's name in quotes, instead of the INSERT. ExecSQL then runs that call and
            ' no row is written.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Builds an UPDATE keyed on ID, with the same empty-field checks as the insert. For ID 7,
    ''' SupportNoteID 3 and CreateByID 12 it yields "UPDATE [Document_Support_Note] SET
    ''' [SupportNoteID] = 3, [CreateByID] = 12, [DocumentPath] = ..., [DocumentName] = ... WHERE
    ''' [ID] = 7". CreateDate is never changed.
    ''' </summary>
    Friend Shared Function GetSQL_Update_Document_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typDocument_Support_Note
                If .DocumentPath = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .DocumentName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [Document_Support_Note] "
                sSQL += " SET "
                sSQL += "  [SupportNoteID] = " & .SupportNoteID
                sSQL += ", [CreateByID] = " & .CreateByID
                sSQL += ", [DocumentPath] = " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
                sSQL += ", [DocumentName] = " & typConnection.dbcConnector.Str2SQL(.DocumentName)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Builds a DELETE keyed only on ID. No field is checked, so any ID value, 0 included, produces
    ''' a statement.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_Document_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [Document_Support_Note] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typDocument_Support_Note.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Returns the plain SELECT of all six columns, the ones Populate_Document_Support_Note reads.
    ''' sCondition is appended as-is right after the table name, so it must start with a space and
    ''' its own keyword, e.g. " WHERE [ID] = 42". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_Document_Support_Note(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [SupportNoteID] "
            sSQL += ", [CreateByID] "
            sSQL += ", [CreateDate] "
            sSQL += ", [DocumentPath] "
            sSQL += ", [DocumentName] "
            sSQL += " FROM [Document_Support_Note] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Listing query joined to [User] for the creator's Username. The INNER JOIN drops notes whose
    ''' CreateByID has no matching User row. It lacks the SupportNoteID and DocumentPath columns
    ''' that Populate_Document_Support_Note reads, so its rows cannot be fed to that method.
    ''' </summary>
    Public Shared Function GetSQL_Document_Support_Note_SupportNoteID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "

            sSQL += " D.ID "
            sSQL += ",D.CreateByID as [CreateByID]"
            sSQL += ",D.documentname as [DocumentName] "
            sSQL += ",U.Username As [Username]"
            ' SQL Server style 103 formats the date as dd/mm/yyyy, which exactly fills char(10),
            ' and the result is returned as text under the alias DateCreate.
            sSQL += ",convert(char(10),D.CreateDate,103) As [DateCreate] "
            sSQL += " FROM [Document_Support_Note] D"
            sSQL += " INNER JOIN [User] U ON D.CreateByID = U.ID"
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Returns every note row for one SupportNoteID as a DataSet. An empty result is not treated as
    ''' an error: it falls through and the dataset is still returned. Only an IsEmpty error or an
    ''' exception yields Nothing.
    ''' </summary>
    Public Shared Function GetDocument_Support_Note_SupportNoteID(ByVal lDocument_Support_Note_SupportNoteID As Long, ByVal typConnection As IConnectionVars) As DataSet

        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""
            ' With an ID of 5 the query ends "INNER JOIN [User] U ON D.CreateByID = U.ID WHERE
            ' [SupportNoteID] = 5". The column is unqualified, which works because only the D
            ' table has a SupportNoteID.
            sSQL = GetSQL_Document_Support_Note_SupportNoteID(typConnection, " WHERE [SupportNoteID] = " & lDocument_Support_Note_SupportNoteID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_Has_Occurred        ' Error Has occured in IsEmpty method
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.Nothing_Found
                    ' Do nothing
            End Select
            Call gcmlFunction.SetDefault(dtsDataset, "")
            Return dtsDataset
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Public lookup by primary key. For ID 42 it passes " WHERE [ID] = 42" to the string overload
    ''' below, and an empty object comes back when no row matches.
    ''' </summary>
    Public Shared Function GetDocument_Support_Note(ByVal lDocument_Support_NoteID As Long, ByVal typConnection As IConnectionVars) As cls_Document_Support_Note
        Dim typReturn As New cls_Document_Support_Note

        Try
            typReturn = GetDocument_Support_Note(" WHERE [ID] = " & lDocument_Support_NoteID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and populates from row 0 only. When several rows
    ''' match, the first one returned wins and the rest are ignored.
    ''' </summary>
    Friend Shared Function GetDocument_Support_Note(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_Document_Support_Note
        Dim typDocument_Support_Note As New cls_Document_Support_Note

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Document_Support_Note(typConnection, sSearchClause)
            typDocument_Support_Note = Populate_Document_Support_Note(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDocument_Support_Note

    End Function
#End Region

#End Region

#Region "File Storage"
    ''' <summary>
    ''' Uploads a local file to the support-note document directory on the server. It returns False
    ''' when the directory is not configured, when the local file cannot be read, or when the API
    ''' answers with a non-success status.
    ''' </summary>
    Public Shared Function SaveRTFToServer(ByVal sFileName As String, ByVal sPath As String, ByVal sNewFileName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim typFile As New cls_FileStructure
            With typFile
                ' The server-side target directory comes from directory configuration. An empty
                ' result stops the upload with a multilingual message instead of an error report.
                .DirectoryFullPath = clsDirectoryConfig.GetDirectoryPath(LANTAVIA.Enums.eDirectoryType.SUPPORT_NOTE_DOCUMENT, typConnection)
                If .DirectoryFullPath = "" Then
                    typConnection.chlHandler.MLMsg_Handler("clsDocument_Support_Note_1", MsgBoxStyle.Exclamation)
                    Return False
                End If
                ' sPath and sFileName are joined without a separator, so sPath must already end
                ' with one, e.g. "C:\Notes\" & "a.rtf".
                .FileContent = GetFileContent(sPath & sFileName, typConnection)
                ' GetFileContent has already reported the read failure when it returns Nothing, so
                ' this method just returns False here.
                If .FileContent Is Nothing Then Return False
                ' The file is stored under sNewFileName, not the local name it was read from.
                .Filename = sNewFileName
            End With

            Dim sAPIUrl As String = String.Format("http://{0}:{1}/api/DocumentStorage/SaveFile", sysInfo.ServerIP, sysInfo.ServerPortNo)
            Dim request As New PostFileRequest With {.Data = typFile}
            Dim response As System.Net.Http.HttpResponseMessage

            response = gcmlAPIHelper.SaveFile(sAPIUrl, request)
            ' Any 2xx status counts as success; the response body is not inspected.
            Return response.IsSuccessStatusCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return blnReturn
        End Try
    End Function

    ''' <summary>
    ''' Asks the storage API to delete sServerFullPath &amp; sFileName, joined without a separator.
    ''' The result is True only for a 2xx status.
    ''' </summary>
    Public Shared Function DeleteDocFromServer(ByVal sFileName As String, ByVal sServerFullPath As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sAPIUrl As String = String.Format("http://{0}:{1}/api/DocumentStorage/DeleteFile", sysInfo.ServerIP, sysInfo.ServerPortNo)
            Dim response As HttpResponseMessage = gcmlAPIHelper.DeleteFile(sAPIUrl, sServerFullPath & sFileName)

            Return response.IsSuccessStatusCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file into memory in one call. A missing file (FileMode.Open) or any read
    ''' error is reported and gives Nothing.
    ''' </summary>
    Public Shared Function GetFileContent(ByVal sFileName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Byte()
        Try
            Using fs As New IO.FileStream(sFileName, FileMode.Open)
                Dim afile() As Byte
                Dim br As IO.BinaryReader = New IO.BinaryReader(fs)
                ' The Long length is cast to Integer, so a file of 2 GB or more overflows here;
                ' the exception is caught and Nothing is returned.
                afile = br.ReadBytes(CType(fs.Length, Integer))
                br.Close()
                fs.Close()
                Return afile
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Fetches a stored file and wraps its bytes in a MemoryStream positioned at 0. On a failed
    ''' request, an empty payload or an exception, the caller still gets a stream, but it is empty.
    ''' </summary>
    Public Shared Function LoadDocumentListRTF(ByVal sPathName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As MemoryStream

        Dim objMemoryStream As New MemoryStream
        Dim typFile As cls_FileStructure = Nothing

        Try
            ' The relative name is prefixed with TextField1 of the SUPPORT_LOCATION parameter
            ' whose description is "DocumentSupportNotePathway", to form the server path the API
            ' is asked for.
            sPathName = typConnection.prmParameters.GetParamClass("SUPPORT_LOCATION", LANTAVIA.Enums.SearchParam_SortByTypes.Description, "DocumentSupportNotePathway").TextField1 & sPathName

            Dim sAPIUrl As String = String.Format("http://{0}:{1}/api/DocumentStorage/GetFile", sysInfo.ServerIP, sysInfo.ServerPortNo)
            Dim response As HttpResponseMessage = gcmlAPIHelper.GetFile(sAPIUrl, sPathName)
            If response.IsSuccessStatusCode Then
                ' .Result blocks until the body is read, so the call runs synchronously. The JSON
                ' body is expected to be a serialized cls_FileStructure.
                typFile = JsonConvert.DeserializeObject(Of cls_FileStructure)(response.Content.ReadAsStringAsync.Result)
            End If


            'Get rtf from Server
            If Not typFile Is Nothing AndAlso typFile.FileContent.Length > 0 Then
                objMemoryStream = New MemoryStream(typFile.FileContent)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return objMemoryStream

    End Function

    'Load file from the server and save it to the local disk
    Public Shared Function SaveRTFToLocalDisk(ByVal sPath As String, ByVal sFileName As String, ByVal sServerFullPath As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Every path that does not reach the write below, exceptions included, leaves this False
        ' as the result.
        SaveRTFToLocalDisk = False
        Dim typServerFile As cls_FileStructure = Nothing

        Try
            ' Unlike LoadDocumentListRTF, the SUPPORT_LOCATION entry is chosen by the caller's
            ' sServerFullPath used as the description, and its TextField1 is prefixed to sPath.
            ' sFileName is only the local destination.
            sPath = typConnection.prmParameters.GetParamClass("SUPPORT_LOCATION", LANTAVIA.Enums.SearchParam_SortByTypes.Description, sServerFullPath).TextField1 & sPath

            Dim sAPIUrl As String = String.Format("http://{0}:{1}/api/DocumentStorage/GetFile", sysInfo.ServerIP, sysInfo.ServerPortNo)
            Dim response As HttpResponseMessage = gcmlAPIHelper.GetFile(sAPIUrl, sPath)
            If response.IsSuccessStatusCode Then
                typServerFile = JsonConvert.DeserializeObject(Of cls_FileStructure)(response.Content.ReadAsStringAsync.Result)
            End If

            ' The local file is opened only when the reply carries the file, so a failed request
            ' leaves any existing file at sFileName as it was and returns False.
            If Not typServerFile Is Nothing AndAlso typServerFile.Filename.Length > 0 AndAlso Not typServerFile.FileContent Is Nothing Then
                'Save rtf to the local machine
                Using FileStream As FileStream = New FileStream(sFileName, FileMode.Create)
                    ' FileMode.Create above truncates or creates the file at sFileName, so an
                    ' existing local copy is replaced by the server bytes.
                    Dim bw As BinaryWriter = New BinaryWriter(FileStream)
                    bw.Write(typServerFile.FileContent)
                    bw.Close()
                    FileStream.Close()
                End Using
                ' True is returned only after the bytes have been written and both writer and
                ' stream are closed.
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

End Class
