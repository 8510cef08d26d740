' Maps rows of the TMS_CNBarcodeScanFile table to cls_TMS_CNBarcodeScanFile objects and builds the
' SQL that reads, inserts, updates and deletes them. Reads go through GetCNBarcodeScanFile, which
' gets a SELECT from GetSQL_CNBarcodeScanFile, runs it on the connection's dbcConnector and passes
' the DataSet to Populate_CNBarcodeScanFile. InsertCNBarcodeScanFile runs one transaction: it
' inserts the header, reads back its identity, inserts the lines, optionally marks items scanned,
' and uploads the scan file to the document storage API before committing. Failures are reported
' through the connection's chlHandler instead of being thrown, so callers get default objects,
' empty strings or False.
Imports DBConnector
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports AdvancedTextBox

''' <summary>
''' All data members are Shared; an instance exists only so the AdvancedTextBox lookup can call
''' GetDetails through iGetDetails.
''' </summary>
Public Class clsCNBarcodeScanFile
    Implements iGetDetails

#Region "Member Variables"

    ''' <summary>
    ''' One shared HTTP helper, used only by InsertCNBarcodeScanFile to post the scan file.
    ''' </summary>
    Private Shared gcmlAPIHelper As New APIHelper

#End Region

#Region "Dataset Control"

    ''' <summary>
    ''' Copies row lRow (default 0, the first row) of the first table into a new object. An empty
    ''' DataSet returns the object with default values, and an error is reported before returning
    ''' it. An lRow past the last row throws, which the Catch reports.
    ''' </summary>
    Public Shared Function Populate_CNBarcodeScanFile(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) _
                                           As cls_TMS_CNBarcodeScanFile
        Dim typCNBarcodeScanFile As New cls_TMS_CNBarcodeScanFile
        Try
            ' DatasetIsEmpty has three outcomes; the True (empty) case is deliberately not
            ' handled, leaving the defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typCNBarcodeScanFile.ID = .Item("ID")
                        typCNBarcodeScanFile.LocationRefTypeID = .Item("LocationRefTypeID")
                        typCNBarcodeScanFile.LocationRefID = .Item("LocationRefID")
                        typCNBarcodeScanFile.Filename = .Item("Filename").ToString
                        ' A NULL DateCreated leaves the property at its default instead of failing
                        ' the cast; a NULL Filename becomes an empty string through ToString.
                        If Not IsDBNull(.Item("DateCreated")) Then typCNBarcodeScanFile.DateCreated = .Item("DateCreated")
                    End With
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Never returns Nothing, so callers must check ID or other fields to tell a found record
        ' from an empty one.
        Return typCNBarcodeScanFile
    End Function

#End Region

#Region "Update/Insert/Delete CNBarcodeScanFile"

    ''' <summary>
    ''' Runs a single UPDATE outside any transaction through ExecSQL and returns whether it
    ''' succeeded; failures are passed to Err_Handler.
    ''' </summary>
    Public Shared Function UpdateCNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile,
                                            ByVal typConnection As IConnectionVars) As Boolean
        Dim bolSuccess As Boolean = False
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_Update_CNBarcodeScanFile(typCNBarcodeScanFile, typConnection)
            bolSuccess = typConnection.dbcConnector.ExecSQL(sSQLString)
            If Not bolSuccess Then _
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Order matters: every database step runs inside one transaction, and the commit happens only
    ''' after the file upload succeeds, so a failed insert, line insert, item update or upload rolls
    ''' all database changes back.
    ''' </summary>
    Public Shared Function InsertCNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile,
                                            ByVal typConnection As IConnectionVars) As Boolean
        Dim bolSuccess As Boolean = False
        Try
            Dim sSQLString As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQLString = GetSQL_Insert_CNBarcodeScanFile(typCNBarcodeScanFile, typConnection)
            bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQLString)

            If bolSuccess Then
                ' The new identity is stored on the object here because the line insert and the
                ' file name prefix below both read it.
                typCNBarcodeScanFile.ID = typConnection.dbcConnector.Identity
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            If bolSuccess Then
                ' The line SQL is built from the same object, now carrying its new ID, and runs in
                ' the same transaction.
                sSQLString = clsCNBarcodeScanFileLines.GetSQL_InsertLines(typCNBarcodeScanFile, typConnection)
                bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQLString)
            End If

            ' Items are marked scanned only for a single scan.
            If bolSuccess And typCNBarcodeScanFile._SingleScan = YesNoType.Yes Then
                bolSuccess = clsTMS_CNItemDetail.UpdateScanned(typCNBarcodeScanFile, typConnection)
            End If

            If bolSuccess Then
                With typCNBarcodeScanFile
                    ' Prefixes the stored file name with the new ID, e.g. ID 42 and "scan.pdf"
                    ' give "42.scan.pdf". This changes the caller's ScanFile object and is not
                    ' reversed by a rollback.
                    .ScanFile.Filename = .ID & "." & .ScanFile.Filename

                    Dim url As String = $"http://{sysInfo.ServerIP}:{sysInfo.ServerPortNo}/api/DocumentStorage/SaveFile"
                    Dim request As New PostFileRequest With {.Data = typCNBarcodeScanFile.ScanFile}
                    ' Any HTTP status outside the 2xx range counts as failure and leads to
                    ' rollback.
                    bolSuccess = gcmlAPIHelper.SaveFile(url, request).IsSuccessStatusCode
                End With
            End If

            ' The commit result decides the final outcome, so a failed commit also goes to the
            ' rollback branch.
            If bolSuccess Then bolSuccess = typConnection.dbcConnector.CommitTransaction()

            ' Every failing step above reaches this single rollback-and-report point.
            If Not bolSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
        Catch ex As Exception
            ' An exception at any step, including the HTTP call, rolls the transaction back.
            bolSuccess = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Returns an empty string when Filename is empty. ID is left out so the database assigns it,
    ''' and DateCreated is set by the server with getdate() instead of the object's value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile,
                                             ByVal typConnection As IConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            With typCNBarcodeScanFile
                If .Filename = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                          "[Filename] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQLString
                End If

                sSQLString = " INSERT INTO [TMS_CNBarcodeScanFile] "
                sSQLString += " ( "
                sSQLString += "  [LocationRefTypeID] "
                sSQLString += ", [LocationRefID] "
                sSQLString += ", [Filename] "
                sSQLString += ", [DateCreated] "
                sSQLString += " ) "

                sSQLString += " VALUES "
                sSQLString += " ( "
                sSQLString += "  " & .LocationRefTypeID
                sSQLString += ", " & .LocationRefID
                ' Only the file name goes through Str2SQL for quoting; the two reference IDs are
                ' numeric and concatenated as they are.
                sSQLString += ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                sSQLString += ", getdate() "
                sSQLString += " ) "
            End With

        Catch ex As Exception
            ' On an exception the caller gets an EXEC LogCriticalError statement naming this
            ' method instead of partly built SQL, so running the result logs the failure.
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Overwrites all four columns of the row whose ID matches, DateCreated included, from the
    ''' object's values; an empty Filename returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Update_CNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile,
                                             ByVal typConnection As IConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            With typCNBarcodeScanFile
                If .Filename = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                          "[Filename] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQLString
                End If

                sSQLString = " UPDATE [TMS_CNBarcodeScanFile] "
                sSQLString = sSQLString & " SET "
                sSQLString = sSQLString & "  [LocationRefTypeID] = " & .LocationRefTypeID
                sSQLString = sSQLString & ",  [LocationRefID] = " & .LocationRefID
                sSQLString = sSQLString & ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                ' Unlike the insert, the date comes from the object through Date2SQL, so an unread
                ' or default DateCreated is written as it is.
                sSQLString = sSQLString & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQLString = sSQLString & " WHERE "
                sSQLString = sSQLString & " [ID] "
                sSQLString = sSQLString & " = "
                sSQLString = sSQLString & .ID
            End With

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Only builds the DELETE keyed on ID; the caller must run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CNBarcodeScanFile(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile,
                                        ByVal typConnection As IConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            sSQLString = " DELETE [TMS_CNBarcodeScanFile] "
            sSQLString = sSQLString & " WHERE "
            sSQLString = sSQLString & " [ID] = " & typCNBarcodeScanFile.ID
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLString
    End Function

#End Region

#Region "SQL - CNBarcodeScanFile"

    ''' <summary>
    ''' sCondition is appended as it is, so it must begin with a space and its own keyword, e.g. "
    ''' WHERE [ID] = 5"; an empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_CNBarcodeScanFile(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [LocationRefTypeID] "
            sSQL += ", [LocationRefID] "
            sSQL += ", [Filename] "
            sSQL += ", [DateCreated] "
            sSQL += " FROM [TMS_CNBarcodeScanFile] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "GetCNBarcodeScanFile from DB"

    ''' <summary>
    ''' Turns an ID into a search clause, e.g. 17 becomes " WHERE [ID] = 17", and defers to the
    ''' overload below.
    ''' </summary>
    Public Shared Function GetCNBarcodeScanFile(ByVal lCNBarcodeScanFileID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_CNBarcodeScanFile
        Dim typCNBarcodeScanFile As New cls_TMS_CNBarcodeScanFile
        Try
            typCNBarcodeScanFile = GetCNBarcodeScanFile(" WHERE [ID] = " & lCNBarcodeScanFileID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCNBarcodeScanFile
    End Function

    ''' <summary>
    ''' When several rows match, only the first row of the result is returned.
    ''' </summary>
    Public Shared Function GetCNBarcodeScanFile(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_CNBarcodeScanFile
        Dim typCNBarcodeScanFile As New cls_TMS_CNBarcodeScanFile
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CNBarcodeScanFile(sSearchClause, typConnection)
            typCNBarcodeScanFile = Populate_CNBarcodeScanFile(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCNBarcodeScanFile
    End Function

#End Region

    ''' <summary>
    ''' Searches by ID, or by code or description, both of which are compared with FileName. lID,
    ''' sCode and sDescription are ByRef and are overwritten only when exactly one row matches.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                                 sSearch1 As String, sSearch2 As String, eSearch As eSearchField,
                                 chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            '** This function is required to by the AdvancedTextBox Control to search and retrieve a Code and Description for this object.
            '** If the search is for an ID then eSearch = lantaviaSearch.Field_ID else eSearch = lantaviaSearch.Field_Code.
            '** Return True if Details have been found.
            '** If the search returns more than one match then return false.
            '** Populate the Code and Description parameters.


            'Build the SQL String
            Dim sSQLString As String = ""
            ' For text searches the query is wrapped as SELECT TOP 2, which is enough to tell a
            ' unique match from an ambiguous one without reading every row.
            If (eSearch <> eSearchField.Field_ID) Then
                sSQLString += " SELECT TOP 2 * FROM ("
            End If
            sSQLString += " SELECT "
            sSQLString += "  [TMS_CNBarcodeScanFile].[ID] "
            sSQLString += ", [TMS_CNBarcodeScanFile].[FileName] "
            sSQLString += " FROM [TMS_CNBarcodeScanFile] "

            If eSearch = eSearchField.Field_ID Then
                ' An ID search compares on the primary key, so it returns at most one row.
                sSQLString += " WHERE [TMS_CNBarcodeScanFile].[ID] = " & lID
            Else
                sSQLString += " ) As [TMS_CNBarcodeScanFile] "
                sSQLString += " WHERE "
                Select Case eSearch
                    Case eSearchField.Field_Code
                        sSQLString += " FileName = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Field_Description
                        sSQLString += " FileName = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            Dim dstTemp As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQLString)

            'Get the data
            Select Case (chlHandler.DatabaseObject.DatasetIsEmpty(dstTemp))
                ' A query error is reported and treated as no match.
                Case TrueFalseErrorType.Error_
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                              chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
            End Select

            ' Two rows mean the text was not unique, so no values are returned.
            If dstTemp.Tables(0).Rows.Count > 1 Then Return False

            'Found an exact match
            sCode = dstTemp.Tables(0).Rows(0).Item("FileName")
            ' FileName fills both the code and the description.
            sDescription = dstTemp.Tables(0).Rows(0).Item("FileName")
            lID = dstTemp.Tables(0).Rows(0).Item("ID")
            Return True
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

End Class
