' Builds SQL text for inserting, updating, deleting and selecting rows of the
' FMS_StandingJNLHeader table from a cls_FMS_StandingJNLHeader object, and runs some of that text
' through the connection's dbcConnector. The GetSQL_ functions only assemble strings. The Insert
' and Update wrappers pass those strings to ExecSQL and report success as a Boolean. Reading goes
' from GetSQL_FMS_StandingJNLHeader to GetDataSet, then to Populate_FMS_StandingJNLHeader, and
' then attaches the task schedule found for the loaded ID. Every method sends exceptions to
' chlHandler.Err_Handler, and on failure the builders return a LogCriticalError call instead of a
' statement.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

''' <summary>
''' Every member is Shared, so callers use the class name directly and the constructor below does no
''' work.
''' </summary>
Public Class clsStandingJNLHeader

    Public Sub New()

    End Sub
    'Insert
    Public Shared Function GetSQL_Insert_FMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal bDeclareFolioNo As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' The column list and the VALUES list are matched by position, so a new column must go in
        ' the same place in both lists. Strings pass through Str2SQL and dates through Date2SQL,
        ' while JournalTypeID, Amount and Active are concatenated using their default string
        ' conversion.
        Dim sSQL As String = ""
        Try
            With typFMS_StandingJNLHeader
                sSQL += " INSERT INTO [FMS_StandingJNLHeader] "
                sSQL += " ( "
                sSQL += "  [StandingJNLCode] "
                sSQL += ", [JournalTypeID] "
                sSQL += ", [JournalDescription] "
                sSQL += ", [Amount] "
                sSQL += ", [LastUsedDate] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UpdatedByID] "
                sSQL += ", [DateCreated] "
                sSQL += ", [CreatedByID] "
                sSQL += ", [Active] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += " " & typConnection.dbcConnector.Str2SQL(.StandingJNLCode)
                sSQL += ", " & .JournalTypeID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.JournalDescription)
                sSQL += ", " & .Amount
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUsedDate)
                ' LastUpdated and DateCreated both take the server's getdate() when the statement
                ' runs, and both user columns take the handler's UserID. A new row therefore
                ' starts with its creator equal to its updater, and the object's own audit values
                ' are ignored.
                sSQL += ", getdate() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", getdate() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", " & .Active
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On any exception the text becomes an EXEC LogCriticalError call naming this method,
            ' so the caller still receives runnable SQL rather than a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The result is either the complete statement or the logging call, never a fragment,
        ' because the Catch block replaces the whole string.
        Return sSQL
    End Function

    'Update
    Public Shared Function GetSQL_Update_FMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_StandingJNLHeader
                ' Sets every editable column from the object but leaves DateCreated and
                ' CreatedByID alone, so the creation audit survives edits. The WHERE clause uses
                ' the object's ID, for example ID 42 gives "WHERE [ID] = 42".
                sSQL = " UPDATE [FMS_StandingJNLHeader] "
                sSQL += " SET "
                sSQL += " [StandingJNLCode] = " & typConnection.dbcConnector.Str2SQL(.StandingJNLCode) & ", "
                sSQL += " [JournalTypeID] = " & .JournalTypeID & ", "
                sSQL += " [JournalDescription] = " & typConnection.dbcConnector.Str2SQL(.JournalDescription) & ", "
                sSQL += " [Amount] = " & .Amount & ", "
                sSQL += " [LastUsedDate] = " & typConnection.dbcConnector.Date2SQL(.LastUsedDate) & ", "
                sSQL += " [LastUpDated] = getdate(), "
                sSQL += " [UpdatedByID] = " & typConnection.chlHandler.UserID & ", "
                sSQL += " [Active] = " & .Active & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    'update No ML
    Public Shared Function GetSQL_Update_FMS_StandingJNLHeader_NonML(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_StandingJNLHeader
                ' Writes the object's LastUsedDate into JournalDate and its LastUpDated into
                ' PostedDate, which are columns the other statements here do not reference. This
                ' variant also leaves the LastUpdated and UpdatedByID audit columns untouched.
                sSQL = " UPDATE [FMS_StandingJNLHeader] "
                sSQL += " SET "
                sSQL += " [StandingJNLCode] = " & typConnection.dbcConnector.Str2SQL(.StandingJNLCode) & ", "
                sSQL += " [JournalTypeID] = " & .JournalTypeID & ", "
                sSQL += " [JournalDescription] = " & typConnection.dbcConnector.Str2SQL(.JournalDescription) & ", "
                sSQL += " [Amount] = " & .Amount & ", "
                sSQL += " [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.LastUsedDate) & ", "
                sSQL += " [PostedDate] = " & typConnection.dbcConnector.Date2SQL(.LastUpDated) & ", "
                sSQL += " [Active] = " & .Active & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    'UpdateLastUsedDate
    Friend Shared Function GetSQL_UpdateLastUsedDate(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The values are copied into locals inside the Try block, so a failure while reading
            ' the object is caught and logged like the others.
            Dim dtmLastUsedDate As Date = typFMS_StandingJNLHeader.LastUsedDate
            Dim lID As Long = typFMS_StandingJNLHeader.ID
            ' Only LastUsedDate changes, so marking a journal as used does not alter who last
            ' edited it or when. The vbNewLine breaks only make the text easier to read and do not
            ' change its meaning.
            sSQL = " UPDATE [FMS_StandingJNLHeader] " & vbNewLine
            sSQL += " SET " & vbNewLine
            sSQL += " [LastUsedDate] = " & typConnection.dbcConnector.Date2SQL(dtmLastUsedDate) & vbNewLine
            sSQL += " WHERE " & vbNewLine
            sSQL += " [ID] = " & lID & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    'Delete
    Friend Shared Function GetSQL_Delete_FMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Removes rows by ID alone, with no condition on Active.
            sSQL = " DELETE [FMS_StandingJNLHeader] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & CStr(typFMS_StandingJNLHeader.ID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    'Get
    Friend Shared Function GetSQL_FMS_StandingJNLHeader(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            ' These column names must match the names Populate_FMS_StandingJNLHeader reads, so a
            ' rename here needs the same rename there.
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [StandingJNLCode] "
            sSQL += ", [JournalTypeID] "
            sSQL += ", [JournalDescription] "
            sSQL += ", [Amount] "
            sSQL += ", [LastUsedDate] "
            sSQL += ", [LastUpDated] "
            sSQL += ", [UpdatedByID] "
            sSQL += ", [DateCreated] "
            sSQL += ", [CreatedByID] "
            sSQL += ", [Active] "
            sSQL += " FROM [FMS_StandingJNLHeader] "
            ' sCondition is appended verbatim after FROM, so it must begin with a space and its
            ' own keyword, such as " WHERE [ID] = 7". The default empty string selects every row.
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    'Populate_Object
    Public Shared Function Populate_FMS_StandingJNLHeader(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_StandingJNLHeader
        ' The object is created before the Try block, so callers always get a non-Nothing result
        ' even when loading fails.
        Dim typFMS_StandingJNLHeader As New cls_FMS_StandingJNLHeader
        ' ReDim to -1 gives StandingJNLDetail zero elements rather than Nothing, so callers can
        ' loop over it without a null check.
        ReDim typFMS_StandingJNLHeader.StandingJNLDetail(-1)
        Try
            ' DatasetIsEmpty has three outcomes. Error logs the connector's stored exception,
            ' False (data present) fills the object from row lRow, and True (no rows) returns the
            ' blank object silently.
            Dim typResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typResult <> TrueFalseErrorType.Error Then
                If typResult = TrueFalseErrorType.False Then
                    ' lRow defaults to 0, so when a clause matches several rows only the first is
                    ' read.
                    With dtsDataset.Tables(0).Rows.Item(lRow)
                        typFMS_StandingJNLHeader.ID = .Item("ID")
                        typFMS_StandingJNLHeader.StandingJNLCode = .Item("StandingJNLCode").ToString
                        typFMS_StandingJNLHeader.JournalTypeID = .Item("JournalTypeID")
                        typFMS_StandingJNLHeader.JournalDescription = .Item("JournalDescription").ToString
                        typFMS_StandingJNLHeader.Amount = .Item("Amount")
                        ' Only the date columns are guarded against DBNull. A null in any other
                        ' column throws, is caught below, and leaves the object partly filled.
                        If Not IsDBNull(.Item("LastUsedDate")) Then typFMS_StandingJNLHeader.LastUsedDate = .Item("LastUsedDate")
                        If Not IsDBNull(.Item("LastUpDated")) Then typFMS_StandingJNLHeader.LastUpDated = .Item("LastUpDated")
                        typFMS_StandingJNLHeader.UpdatedByID = .Item("UpdatedByID")
                        If Not IsDBNull(.Item("DateCreated")) Then typFMS_StandingJNLHeader.DateCreated = .Item("DateCreated")
                        typFMS_StandingJNLHeader.CreatedByID = .Item("CreatedByID")
                        typFMS_StandingJNLHeader.Active = .Item("Active")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_StandingJNLHeader
    End Function

    'Update
    Public Shared Function UpdateFMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Assigning to the function name sets the default result, which stays False if ExecSQL
        ' fails or an exception occurs. If the builder had caught an error, the text executed here
        ' is the LogCriticalError call.
        UpdateFMS_StandingJNLHeader = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_StandingJNLHeader(typFMS_StandingJNLHeader, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFMS_StandingJNLHeader = True

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'UpdateLastUsedDate_FMS_StandingJNL
    Public Shared Function UpdateLastUsedDate_FMS_StandingJNL(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Runs the statement that changes only LastUsedDate, so the audit columns keep their
        ' previous values.
        UpdateLastUsedDate_FMS_StandingJNL = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_UpdateLastUsedDate(typFMS_StandingJNLHeader, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateLastUsedDate_FMS_StandingJNL = True

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertFMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertFMS_StandingJNLHeader = False
        Try
            Dim sSQL As String = ""
            ' The insert does not read back the new row's identity, so the object's ID is not
            ' changed by this call.
            sSQL = GetSQL_Insert_FMS_StandingJNLHeader(typFMS_StandingJNLHeader, True, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFMS_StandingJNLHeader = True

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into a clause with its leading space, for example 15 becomes " WHERE [ID] =
    ''' 15", and delegates to the string overload so both overloads share one loading path.
    ''' </summary>
    Public Shared Function GetFMS_StandingJNLHeader(ByVal lFMS_StandingJNLHeaderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_StandingJNLHeader
        Dim typFMS_StandingJNLHeader As New cls_FMS_StandingJNLHeader
        Try
            typFMS_StandingJNLHeader = GetFMS_StandingJNLHeader(" WHERE [ID] = " & CStr(lFMS_StandingJNLHeaderID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_StandingJNLHeader
    End Function

    ''' <summary>
    ''' The caller owns the syntax and quoting of sSearchClause because it is appended unchanged. If
    ''' several rows match, only the first becomes the returned header.
    ''' </summary>
    Public Shared Function GetFMS_StandingJNLHeader(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_StandingJNLHeader
        Dim typFMS_StandingJNLHeader As New cls_FMS_StandingJNLHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_StandingJNLHeader(typConnection, sSearchClause)
            ' The header must be populated first, because the task schedule lookup that follows
            ' uses eTaskType.MonthEndJournal and the ID read from this row.
            typFMS_StandingJNLHeader = Populate_FMS_StandingJNLHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            'Populate their TaskSchedule information if there is any
            typFMS_StandingJNLHeader._TaskSchedule = clsTaskSchedule.GetTaskSchedule(eTaskType.MonthEndJournal, typFMS_StandingJNLHeader.ID, typConnection, True)

        Catch ex As Exception
            ' An exception from either the load or the schedule lookup is logged here. The method
            ' then returns whatever object was last assigned, which can be a filled header without
            ' its schedule.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_StandingJNLHeader
    End Function

End Class
