' Maps rows of the ReleaseNotes table to cls_ReleaseNote entities and back, building SQL text and
' running it through the connector held in an IConnectionVars. Reads go from GetReleaseNote by ID
' to GetReleaseNote by clause, then GetSQL_ReleaseNote, the connector's GetDataSet and
' Populate_ReleaseNote, which copies one row into a new entity. Insert, update and delete each
' open a transaction, run the SQL from the matching GetSQL_ builder, commit only after the
' statement succeeds, and roll back otherwise. Exceptions are passed to the connection's
' chlHandler and not rethrown here, so failures show up as default entities, False, or fallback
' SQL text. The column lists in SELECT, INSERT, UPDATE and Populate_ReleaseNote must stay in step.
Option Strict Off
Option Explicit On

Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums

''' <summary>
''' Every member is Shared and the class keeps no fields, so each call gets its connection, and with
''' it the connector and error handler, as a parameter.
''' </summary>
Public Class clsReleaseNote

    ''' <summary>
    ''' Copies row iRow of the first table into a new entity, reading columns by the names
    ''' GetSQL_ReleaseNote selects; iRow defaults to 0, the first row.
    ''' </summary>
    Public Shared Function Populate_ReleaseNote(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ReleaseNote
        Dim resReleaseNote As New cls_ReleaseNote
        Dim tRow As DataRow

        Try
            ' An empty dataset leaves the returned entity at its defaults without reporting
            ' anything. Any result other than True or False is reported as an error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.[True]
                    ' No row: the entity stays at its defaults.
                Case TrueFalseErrorType.[False]
                    ' iRow is not checked against the row count; an out-of-range index throws
                    ' here, before any field is set, and the catch returns the entity at its
                    ' defaults.
                    tRow = dtsDataset.Tables(0).Rows(iRow)
                    resReleaseNote.ID = CLng(tRow("ID"))
                    resReleaseNote.TFSChangeSetID = CInt(tRow("TFSChangeSetID"))
                    resReleaseNote.DeveloperText = tRow("DeveloperText").ToString()
                    resReleaseNote.ClientText = tRow("ClientText").ToString()
                    resReleaseNote.ClientPrefs = tRow("clientprefs").ToString()
                    ' ChangeDate is the only column checked for DBNull; a null ID, TFSChangeSetID
                    ' or Bug makes its conversion throw, and the entity returns holding only the
                    ' fields set before that column. Text columns read DBNull as an empty string
                    ' through ToString.
                    If Not IsDBNull(tRow("ChangeDate")) Then resReleaseNote.ChangeDate = CDate(tRow("ChangeDate"))
                    resReleaseNote.VersionNo = tRow("VersionNo").ToString
                    resReleaseNote.ModuleName = tRow("ModuleName").ToString
                    resReleaseNote.UserName = tRow("UserName").ToString
                    resReleaseNote.Screen = tRow("Screen").ToString
                    resReleaseNote.Bug = CBool(tRow("Bug"))
                    resReleaseNote.QANotes = tRow("QANotes").ToString()
                    resReleaseNote.LPTaskURL = tRow("LPTaskURL").ToString()
                    resReleaseNote.LANTAVIASupportNo = tRow("LANTAVIASupportNo").ToString()
                    tRow = Nothing
                Case Else
                    ' The connector reported neither True nor False, so its stored exception is
                    ' the one handed to the error handler.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            ' Whatever fields were assigned before the failure stay in the returned entity.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return resReleaseNote
    End Function

    ''' <summary>
    ''' Returns True only when both ExecTransaction and CommitTransaction succeed. For example, a
    ''' successful statement followed by a failed commit gives False, a rollback and an error
    ''' report.
    ''' </summary>
    Public Shared Function UpdateReleaseNote(ByVal typReleaseNote As LANTAVIA.Entities.cls_ReleaseNote, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim Result As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_ReleaseNote(typReleaseNote, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit result replaces Result, so a failed commit also reaches the rollback
            ' branch below.
            If Result Then Result = typConnection.dbcConnector.CommitTransaction()
            If Not Result Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception from the builder, execution or commit still rolls the open transaction
            ' back before reporting.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same transaction sequence as UpdateReleaseNote, but after reporting a failed statement or
    ''' commit it also clears the connector's stored error, which the update and delete methods do
    ''' not do.
    ''' </summary>
    Public Shared Function InsertReleaseNote(ByVal typReleaseNote As LANTAVIA.Entities.cls_ReleaseNote, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim Result As Boolean = False

        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_ReleaseNote(typReleaseNote, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Result Then Result = typConnection.dbcConnector.CommitTransaction()
            If Not Result Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Builds an INSERT for every column but ID, which the statement never writes. TFSChangeSetID
    ''' is concatenated as a bare number; the other values go through the connector's Str2SQL or
    ''' Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ReleaseNote(ByVal typReleaseNote As LANTAVIA.Entities.cls_ReleaseNote, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Dim typTemp As LANTAVIA.Entities.cls_ReleaseNote

        Try
            With typReleaseNote
                'First asign to a temp variable
                typTemp = typReleaseNote
                sSQL = " INSERT INTO [ReleaseNotes] "
                sSQL += " ( "
                sSQL += "  [TFSChangeSetID] "
                sSQL += ", [DeveloperText] "
                sSQL += ", [ClientText] "
                sSQL += ", [clientprefs] "
                sSQL += ", [ChangeDate] "
                sSQL += ", [VersionNo] "
                sSQL += ", [ModuleName] "
                sSQL += ", [UserName] "
                sSQL += ", [Screen] "
                sSQL += ", [Bug] "
                sSQL += ", [QANotes] "
                sSQL += ", [LPTaskURL] "
                sSQL += ", [LANTAVIASupportNo] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typTemp.TFSChangeSetID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.DeveloperText)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.ClientText)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.ClientPrefs)

                ' A Date left unset equals Nothing (the minimum Date), so an entity whose
                ' ChangeDate was never assigned is stored with the current local time instead. The
                ' update builder has no such default.
                If typTemp.ChangeDate = Nothing Then typTemp.ChangeDate = Now
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(typTemp.ChangeDate)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.VersionNo)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.ModuleName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.UserName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.Screen)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.Bug)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.QANotes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.LPTaskURL)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.LANTAVIASupportNo)
                sSQL += " ) "
                typTemp = Nothing
            End With

        Catch ex As Exception
            ' On failure the caller receives this EXEC statement naming the method instead of the
            ' INSERT, so InsertReleaseNote runs that text in the transaction.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every column but ID and selects the row by ID. ChangeDate is
    ''' written as given, so an unset date goes to Date2SQL as the minimum Date.
    ''' </summary>
    Public Shared Function GetSQL_Update_ReleaseNote(ByVal typReleaseNote As LANTAVIA.Entities.cls_ReleaseNote, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Dim typTemp As LANTAVIA.Entities.cls_ReleaseNote

        Try
            With typReleaseNote
                'First asign to a temp variable
                typTemp = typReleaseNote
                sSQL = " UPDATE [ReleaseNotes] "
                sSQL += " SET "
                sSQL += "  [TFSChangeSetID] = " & typTemp.TFSChangeSetID
                sSQL += ", [DeveloperText] = " & typConnection.dbcConnector.Str2SQL(typTemp.DeveloperText)
                sSQL += ", [ClientText] = " & typConnection.dbcConnector.Str2SQL(typTemp.ClientText)
                sSQL += ", [clientprefs] = " & typConnection.dbcConnector.Str2SQL(typTemp.ClientPrefs)
                sSQL += ", [ChangeDate] = " & typConnection.dbcConnector.Date2SQL(typTemp.ChangeDate)
                sSQL += ", [VersionNo] = " & typConnection.dbcConnector.Str2SQL(typTemp.VersionNo)
                sSQL += ", [ModuleName] = " & typConnection.dbcConnector.Str2SQL(typTemp.ModuleName)
                sSQL += ", [UserName] = " & typConnection.dbcConnector.Str2SQL(typTemp.UserName)
                sSQL += ", [Screen] = " & typConnection.dbcConnector.Str2SQL(typTemp.Screen)
                sSQL += ", [Bug] = " & typConnection.dbcConnector.Str2SQL(typTemp.Bug)
                sSQL += ", [QANotes] = " & typConnection.dbcConnector.Str2SQL(typTemp.QANotes)
                sSQL += ", [LPTaskURL] = " & typConnection.dbcConnector.Str2SQL(typTemp.LPTaskURL)
                sSQL += ", [LANTAVIASupportNo] = " & typConnection.dbcConnector.Str2SQL(typTemp.LANTAVIASupportNo)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' ID is appended as a bare number; ID 42 ends the statement with " WHERE  [ID]  =
                ' 42". An entity still at its default ID of 0 changes no row unless a row has ID
                ' 0.
                sSQL &= typTemp.ID
                typTemp = Nothing
            End With

        Catch ex As Exception
            ' Same fallback as the insert builder: the caller gets an EXEC statement naming this
            ' method in place of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only the entity's ID is used. Unlike the insert and update builders, the catch returns
    ''' whatever text was built so far rather than a fallback statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ReleaseNote(ByVal typReleaseNote As LANTAVIA.Entities.cls_ReleaseNote, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ReleaseNotes] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typReleaseNote.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' ID-based overload; DeleteReleaseNote uses this one.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ReleaseNote(ByVal lReleaseNoteID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ReleaseNotes] "
            sSQL += " WHERE "
            ' For ID 7 the result is " DELETE [ReleaseNotes]  WHERE  [ID] = 7".
            sSQL += " [ID] = " & lReleaseNoteID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must bring its own leading space and
    ''' keyword, such as " WHERE [ID] = 5" as GetReleaseNote passes; the empty default selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_ReleaseNote(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [TFSChangeSetID] "
            sSQL += ", [DeveloperText] "
            sSQL += ", [ClientText] "
            sSQL += ", [clientprefs] "
            sSQL += ", [ChangeDate] "
            sSQL += ", [VersionNo] "
            sSQL += ", [ModuleName] "
            sSQL += ", [UserName] "
            sSQL += ", [Screen] "
            sSQL += ", [Bug] "
            sSQL += ", [QANotes] "
            sSQL += ", [LPTaskURL] "
            sSQL += ", [LANTAVIASupportNo] "
            sSQL += " FROM [ReleaseNotes] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetReleaseNote(ByVal lReleaseNoteID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ReleaseNote
        Dim resReleaseNote As New cls_ReleaseNote
        Try
            resReleaseNote = GetReleaseNote(" WHERE [ID] = " & lReleaseNoteID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return resReleaseNote
    End Function

    ''' <summary>
    ''' sSearchClause is appended after the FROM of the standard SELECT. Only the first row of the
    ''' result is read, so a clause matching several rows yields whichever row comes back first, and
    ''' no match yields an entity at its defaults.
    ''' </summary>
    Public Shared Function GetReleaseNote(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ReleaseNote
        Dim resReleaseNote As New cls_ReleaseNote
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_ReleaseNote(typConnection, sSearchClause)
            ' Populate_ReleaseNote is called without iRow, so it reads row 0.
            resReleaseNote = Populate_ReleaseNote(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return resReleaseNote
    End Function

    ''' <summary>
    ''' Same sequence as UpdateReleaseNote using the ID-based delete builder: begin, execute, commit
    ''' on success, and roll back and report on any failure; it returns True only when the commit
    ''' succeeds.
    ''' </summary>
    Public Shared Function DeleteReleaseNote(ByVal lReleaseNoteID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim Result As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Delete_ReleaseNote(lReleaseNoteID, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Result Then Result = typConnection.dbcConnector.CommitTransaction()
            If Not Result Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Result
    End Function

End Class
