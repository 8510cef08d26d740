' Maps rows of the Documentation table onto cls_Documentation entities, builds the table's SELECT,
' INSERT, UPDATE and DELETE statements as concatenated SQL text, and moves RTF documents to and
' from a document storage web API. Reads run GetDocumentation(ID) into GetDocumentation(clause),
' then GetSQL_Documentation, then dbcConnector.GetDataSet, then Populate_Documentation, which
' copies a single row. Writes pass the entity to a GetSQL_ builder and run the text through
' dbcConnector.ExecSQL; an insert then reloads the new row to learn its generated number. Errors
' are reported to chlHandler.Err_Handler instead of being thrown, so callers see a default entity,
' False, an empty stream or a LogCriticalError statement.
Imports DevExpress.XtraRichEdit
Imports LANTAVIA.Entities
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.IO

''' <summary>
''' Also serves as the lookup provider for AdvancedTextBox controls through iGetDetails, resolving
''' Documentation records by number or name.
''' </summary>
Public Class clsDocumentation
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' One shared helper serves every LoadRTF and SaveRTFToServer_ioStream call in the process;
    ''' both build their own URL and hand it to this instance.
    ''' </summary>
    Public Shared gcmlAPIHelper As New CommonLibrary.APIHelper
    '-------
    ' Populate Documetation
    '-------
    Public Shared Function Populate_Documentation(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_Documentation
        ' Created before the Try so the caller always receives an object: when the dataset is
        ' empty, errors, or the copy fails, this default entity (or the partly filled one) is
        ' returned.
        Dim typDocumentation As New LANTAVIA.Entities.cls_Documentation
        Try

            ' DatasetIsEmpty answers with three states; only False (rows present) fills the
            ' entity, and the True state matches no Case, so an empty result leaves every property
            ' at its default.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' lRow selects the row to copy and defaults to the first; an index past the
                    ' last row raises an exception that the Catch below reports.
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' ID and the other columns assigned without a DBNull test must hold values
                        ' in the row; text columns read through ToString turn DBNull into an empty
                        ' string.
                        typDocumentation.ID = .Item("ID")
                        typDocumentation.DocumentationNo = .Item("DocumentationNo").ToString
                        typDocumentation.DocumentationType = .Item("DocumentationType")         '  1. COMPANY PROFILE \ 2. PRODUCT MANAGEMENT
                        typDocumentation.InternalUse = .Item("InternalUse")                     ' YES = 1, NO = 2
                        typDocumentation.Name = .Item("Name").ToString
                        typDocumentation.Notes = .Item("Notes").ToString
                        typDocumentation.Documentation = .Item("Documentation").ToString
                        typDocumentation.ModuleID = .Item("ModuleID")                           ' Module ID for Modular Documentation
                        typDocumentation.VersionStart = .Item("VersionStart")                   ' Start from which version the documentation will be applied
                        typDocumentation.VersionEnd = .Item("VersionEnd")                       ' End of version in which the documentation will be deleted
                        typDocumentation.Status = .Item("Status")                               'Active = 1 , Inactive = 0 / Confirm , 2 - Rollback
                        typDocumentation.EnteredByID = .Item("EnteredByID")
                        ' Only the two date columns are allowed to be NULL; when they are, the
                        ' entity keeps its default date.
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typDocumentation.EnteredDate = .Item("EnteredDate")
                        End If
                        typDocumentation.LastUpdatedID = .Item("LastUpdatedID")
                        If Not IsDBNull(.Item("LastUpdatedDate")) Then
                            typDocumentation.LastUpdatedDate = .Item("LastUpdatedDate")
                        End If

                    End With
            End Select
        Catch Ex As Exception
            ' An exception part way through the copy returns the entity with the properties set so
            ' far.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typDocumentation
    End Function

    '-------
    ' CRUD - Documentation
    '-------
    Public Shared Function UpdateDocumentation(ByVal typDocumentation As LANTAVIA.Entities.cls_Documentation, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Starts False so an exception from building or running the statement yields False to the
        ' caller.
        Dim blnSuccessfull As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_Documentation(typDocumentation, typConnection)
            ' If the builder failed, its text is the LogCriticalError call, so this runs that
            ' logging statement instead of an update.
            blnSuccessfull = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnSuccessfull Then
                ' ExecSQL reports failure by return value, so the connector's stored error is
                ' fetched and passed to the handler here.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccessfull
    End Function

    ''' <summary>
    ''' Inserts the entity and, on success, writes the new ID and generated DocumentationNo back
    ''' into the same object the caller passed in.
    ''' </summary>
    Public Shared Function InsertDocumentation(ByVal typDocumentation As LANTAVIA.Entities.cls_Documentation, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnSuccessfull As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_Documentation(typDocumentation, typConnection)
            blnSuccessfull = typConnection.dbcConnector.ExecSQL(sSQL)
            If blnSuccessfull Then
                ' Identity is read right after the successful ExecSQL so it refers to this insert;
                ' ID must be set before the reload on the next line, which looks the row up by it.
                typDocumentation.ID = typConnection.dbcConnector.Identity
                ' DocumentationNo is produced inside the SQL batch and never returned by ExecSQL,
                ' so the row is read back only to copy that one field.
                typDocumentation.DocumentationNo = GetDocumentation(CLng(typDocumentation.ID), typConnection).DocumentationNo
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccessfull
    End Function

    '---------
    ' SQL Insert
    '---------
    Public Shared Function GetSQL_Insert_Documentation(ByVal typDocumentation As LANTAVIA.Entities.cls_Documentation, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Starts empty so the Catch branch and the concatenations below have a defined base.
        GetSQL_Insert_Documentation = ""
        Try
            With typDocumentation

                ' The batch declares a variable so the number is computed on the server in the
                ' same statement as the insert; it holds up to 20 characters.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " DECLARE @DocumentationNo AS nvarchar(20) "
                ' GenerateNumber returns SQL text for the DOCUMENTATION sequence, wrapped here in
                ' parentheses so it is evaluated as a scalar expression assigned to
                ' @DocumentationNo.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " SET @DocumentationNo = (" & clsCommonFunctions.GenerateNumber("DOCUMENTATION", typConnection) & ")"

                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " INSERT INTO [Documentation] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ( "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & "  [DocumentationNo] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [DocumentationType] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [InternalUse] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Name] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Notes] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Documentation] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [ModuleID] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [VersionStart] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [VersionEnd] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [Status] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [EnteredByID] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [EnteredDate] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [LastUpdatedID] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", [LastUpdatedDate] "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ) "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " VALUES "
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ( "
                ' The variable set above fills the first column, so DocumentationNo on the entity
                ' is ignored by the insert.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " @DocumentationNo "
                ' Numeric properties are concatenated as their plain string form with no quoting;
                ' text goes through Str2SQL and dates through Date2SQL, so a new column must use
                ' the helper that matches its type.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .DocumentationType
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .InternalUse
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Str2SQL(.Documentation)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .ModuleID
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .VersionStart
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .VersionEnd
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .Status
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .EnteredByID
                ' Date2SQL receives the entity's date even when Populate_Documentation left it at
                ' its default because the source column was NULL.
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & .LastUpdatedID
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdatedDate)
                GetSQL_Insert_Documentation = GetSQL_Insert_Documentation & " ) "
            End With
        Catch Ex As Exception
            ' On an exception the builder returns a call to the LogCriticalError procedure with
            ' this method's name, so a caller that executes the result logs the failure instead of
            ' running half-built SQL.
            GetSQL_Insert_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '---------
    ' SQL Update
    '---------
    Public Shared Function GetSQL_Update_Documentation(ByVal typDocumentation As LANTAVIA.Entities.cls_Documentation, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Starts empty; the first concatenation below replaces the value rather than appending.
        GetSQL_Update_Documentation = ""
        Try
            With typDocumentation
                GetSQL_Update_Documentation = " UPDATE [Documentation] "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " SET "
                ' Every column, including DocumentationNo and the Entered fields, is overwritten
                ' from the entity, so the entity should be fully loaded before an update or those
                ' columns take its defaults.
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & "  [DocumentationNo] = " & typConnection.dbcConnector.Str2SQL(.DocumentationNo)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [DocumentationType] = " & .DocumentationType
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [InternalUse] = " & .InternalUse
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Documentation] = " & typConnection.dbcConnector.Str2SQL(.Documentation)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [ModuleID] = " & .ModuleID
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [VersionStart] = " & .VersionStart
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [VersionEnd] = " & .VersionEnd
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [Status] = " & .Status
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [EnteredByID] = " & .EnteredByID
                ' Dates are formatted by Date2SQL exactly as in the insert, keeping both
                ' statements consistent for the same entity.
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [LastUpdatedID] = " & .LastUpdatedID
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & ", [LastUpdatedDate] = " & typConnection.dbcConnector.Date2SQL(.LastUpdatedDate)
                ' The row is matched only by ID; with ID 42 the statement ends in WHERE [ID] = 42.
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " WHERE "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " [ID] "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & " = "
                GetSQL_Update_Documentation = GetSQL_Update_Documentation & .ID

            End With
        Catch Ex As Exception
            GetSQL_Update_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Delete SQL - Documentation
    Public Shared Function GetSQL_Delete_Documentation(ByVal typDocumentation As LANTAVIA.Entities.cls_Documentation, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Builds the text only; the caller executes it, and it removes at most the row whose ID
        ' matches the entity.
        GetSQL_Delete_Documentation = ""
        Try
            GetSQL_Delete_Documentation = " DELETE [Documentation] "
            GetSQL_Delete_Documentation = GetSQL_Delete_Documentation & " WHERE "
            ' ID is appended unquoted, as in the update.
            GetSQL_Delete_Documentation = GetSQL_Delete_Documentation & " [ID] = " & typDocumentation.ID

        Catch Ex As Exception
            ' Same fallback as the other builders: the returned text logs the failure under this
            ' method's name.
            GetSQL_Delete_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function


    '---------
    ' SQL Select
    '---------
    Public Shared Function GetSQL_Documentation(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Starts empty so the Catch fallback and concatenation have a defined base.
        GetSQL_Documentation = ""
        Try
            ' Column order here matches the names read in Populate_Documentation, which reads by
            ' name, so added columns must be listed here and read there.
            GetSQL_Documentation = " SELECT "
            GetSQL_Documentation = GetSQL_Documentation & "  [ID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [DocumentationNo] "
            GetSQL_Documentation = GetSQL_Documentation & ", [DocumentationType] "
            GetSQL_Documentation = GetSQL_Documentation & ", [InternalUse] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Name] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Notes] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Documentation] "
            GetSQL_Documentation = GetSQL_Documentation & ", [ModuleID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [VersionStart] "
            GetSQL_Documentation = GetSQL_Documentation & ", [VersionEnd] "
            GetSQL_Documentation = GetSQL_Documentation & ", [Status] "
            GetSQL_Documentation = GetSQL_Documentation & ", [EnteredByID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [EnteredDate] "
            GetSQL_Documentation = GetSQL_Documentation & ", [LastUpdatedID] "
            GetSQL_Documentation = GetSQL_Documentation & ", [LastUpdatedDate] "
            GetSQL_Documentation = GetSQL_Documentation & " FROM [Documentation] "
            ' sCondition is appended verbatim after the table name, so it must start with a space
            ' and its own keyword, for example " WHERE [ID] = 7"; an empty condition selects every
            ' row.
            GetSQL_Documentation = GetSQL_Documentation & sCondition
        Catch Ex As Exception
            ' The fallback statement is returned instead of a SELECT, so the following GetDataSet
            ' receives a logging call.
            GetSQL_Documentation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '---------
    ' Populate
    '---------
    Public Shared Function GetDocumentation(ByVal lDocumentationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_Documentation

        ' A default entity is returned if the call on the next line throws.
        GetDocumentation = New LANTAVIA.Entities.cls_Documentation
        Try
            ' Turns the ID into a search clause for the string overload, e.g. 15 becomes " WHERE
            ' [ID] = 15".
            GetDocumentation = GetDocumentation(" WHERE [ID] = " & lDocumentationID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs any caller-supplied clause and returns the entity for the first row, or a default
    ''' entity when nothing matches.
    ''' </summary>
    Public Shared Function GetDocumentation(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_Documentation
        Dim typDocumentation As New LANTAVIA.Entities.cls_Documentation
        Try
            Dim dtsData As DataSet

            Dim sSQL As String = ""
            sSQL = GetSQL_Documentation(typConnection, sSearchClause)
            ' Dataset filled from the assembled SELECT; emptiness and errors are judged by
            ' Populate_Documentation through DatasetIsEmpty.
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Row 0 is fixed, so when a clause matches several rows only the first in the returned
            ' order is used.
            typDocumentation = Populate_Documentation(dtsData, typConnection, 0)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typDocumentation
    End Function

    '---------
    ' Gets Details
    '---------
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            ' Delegates to the common lookup with table Documentation, DocumentationNo as the code
            ' column and Name as the description column; lID, sCode and sDescription are ByRef, so
            ' the lookup fills them for the textbox.
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "Documentation", "DocumentationNo", "Name", False, "", chlHandler, "")

        Catch Ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after the handler has reported an exception, telling the control no record
        ' was resolved.
        Return False
    End Function


    ''' <summary>
    '''     Loads an RTF file from the server and returns a MemoryStream
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadRTF(ByVal sPath As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As MemoryStream
        ' An empty stream is returned when the request fails, the status is not a success, or the
        ' file has no content, so callers should check its length.
        Dim mstmDocument = New MemoryStream()
        Try
            ' The caller's path is relative: it is prefixed with TextField1 of the
            ' DOCUMENTATION_LOCATION entry in SYS_PREFERENCES by plain concatenation, so any
            ' separator between the two must already be in one of them.
            sPath = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", LANTAVIA.Enums.SearchParam_SortByTypes.MasterCode, "DOCUMENTATION_LOCATION").TextField1 & sPath

            Dim cfsFileStructure As LANTAVIA.Entities.cls_FileStructure
            ' The endpoint address is built from the server IP and port held in the global
            ' sysInfo, with the GetFile route appended.
            Dim sURL As String = $"http://" & Mod_GlobalVariables.sysInfo.ServerIP & ":" & Mod_GlobalVariables.sysInfo.ServerPortNo & "/api/DocumentStorage/GetFile"
            Dim httpResponseMessage = gcmlAPIHelper.GetFile(sURL, sPath)
            If httpResponseMessage.IsSuccessStatusCode Then
                ' Result blocks the calling thread until the response body is read; the JSON body
                ' carries the file bytes in FileContent.
                cfsFileStructure = JsonConvert.DeserializeObject(Of LANTAVIA.Entities.cls_FileStructure)(httpResponseMessage.Content.ReadAsStringAsync().Result)
                If Not cfsFileStructure.FileContent Is Nothing Then
                    ' A stream constructed over the byte array starts at position 0, so it can be
                    ' loaded directly without rewinding.
                    mstmDocument = New MemoryStream(cfsFileStructure.FileContent)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return mstmDocument
    End Function

    ''' <summary>
    ''' sServerFullPath is a parameter code, not a path: it is looked up in SYS_PREFERENCES to find
    ''' the target directory, while sFileName names the file in it.
    ''' </summary>
    Public Shared Function SaveRTFToServer_ioStream(ByVal sFileName As String, ByVal sServerFullPath As String, ByVal recRichEdit As RichEditControl, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        SaveRTFToServer_ioStream = False
        Try

            ' Save the document to a MemoryStream
            Dim mstmDocument As New System.IO.MemoryStream()
            Dim cfsFileStructure = New LANTAVIA.Entities.cls_FileStructure()
            ' The editor's whole document is written as RTF into the stream, matching the format
            ' LoadRTF returns.
            recRichEdit.SaveDocument(mstmDocument, DocumentFormat.Rtf)

            ' Transfer the file content to the server
            ' (The server just saves or overwrites the file to a given path and filename)

            cfsFileStructure.DirectoryFullPath = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", LANTAVIA.Enums.SearchParam_SortByTypes.MasterCode, sServerFullPath).TextField1
            ' ToArray copies the entire written content regardless of the stream's current
            ' position, so no rewind is needed after SaveDocument.
            cfsFileStructure.FileContent = mstmDocument.ToArray()
            cfsFileStructure.Filename = sFileName

            ' Same host and port as LoadRTF, with the SaveFile route.
            Dim sURL As String = $"http://" & Mod_GlobalVariables.sysInfo.ServerIP & ":" & Mod_GlobalVariables.sysInfo.ServerPortNo & "/api/DocumentStorage/SaveFile"
            ' The file description is wrapped in a PostFileRequest under Data, the shape the
            ' SaveFile call here sends.
            Dim sServerPathRequest As New LANTAVIA.Entities.PostFileRequest With {
                                            .Data = cfsFileStructure
                                        }
            ' Success means only that the HTTP status was a success code; the response body is not
            ' read.
            SaveRTFToServer_ioStream = gcmlAPIHelper.SaveFile(sURL, sServerPathRequest).IsSuccessStatusCode

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        ' Still False if any step before the save request raised an exception.
        Return SaveRTFToServer_ioStream
    End Function

End Class
