' Reads and writes the ArchiveSetup configuration, which holds the archive database name, linked
' server name, address, port and login. GetArchiveSetup selects the table and
' Populate_ArchiveSetup copies the rows into one cls_ArchiveSetup. SaveArchiveSetup sends a single
' batch that runs the update builder's statement when any row exists and the insert builder's
' otherwise. The builders return SQL text. On an exception they return an EXEC LogCriticalError
' call instead and report the error to chlHandler.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection
Imports LANTAVIA.Enums
Imports System.Text

Public Class clsArchiveSetup

    ''' <summary>
    ''' Every row is copied into the same object, so with several rows the last one read wins. An
    ''' error result or an empty dataset gives a default object. The nullable date columns keep
    ''' their defaults when null. The text columns use ToString, which turns DBNull into an empty
    ''' string.
    ''' </summary>
    Public Shared Function Populate_ArchiveSetup(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As cls_ArchiveSetup
        Dim typArchiveSetup As New cls_ArchiveSetup
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error 'Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False 'Data available
                    For Each myRow As DataRow In dtsDataset.Tables(0).Rows

                        typArchiveSetup.ID = myRow("ID")
                        typArchiveSetup.ArchiveDatabaseName = myRow("ArchiveDatabaseName").ToString
                        typArchiveSetup.LinkedServerName = myRow("LinkedServerName").ToString
                        If Not IsDBNull(myRow("LastRunDate")) Then typArchiveSetup.LastRunDate = myRow("LastRunDate")
                        If Not IsDBNull(myRow("LastUpdated")) Then typArchiveSetup.LastUpdated = myRow("LastUpdated")
                        typArchiveSetup.LastUserID = myRow("LastUserID")
                        typArchiveSetup.IPAddress = myRow("IPAddress").ToString
                        typArchiveSetup.PortNo = myRow("PortNo")
                        typArchiveSetup.UserName = myRow("UserName").ToString
                        typArchiveSetup.Password = myRow("Password").ToString
                        myRow = Nothing
                    Next
                Case Else 'No data
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typArchiveSetup
    End Function

    ''' <summary>
    ''' Runs as one ExecSQL call outside any transaction, and its result is returned. On an
    ''' exception the Boolean return variable is never assigned, so the method returns False.
    ''' </summary>
    Public Shared Function SaveArchiveSetup(ByVal typArchiveSetup As cls_ArchiveSetup, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As New StringBuilder
            ' The check matches if any row exists. The UPDATE built below has no WHERE clause, so
            ' it sets every row in the table.
            sSQL.AppendLine("IF EXISTS(SELECT ID FROM ArchiveSetup)")
            sSQL.AppendLine(" BEGIN")
            sSQL.AppendLine(GetSQL_Update_ArchiveSetup(typArchiveSetup, typConnection))
            sSQL.AppendLine(" END ")
            sSQL.AppendLine("ELSE ")
            sSQL.AppendLine(" BEGIN ")
            sSQL.AppendLine(GetSQL_Insert_ArchiveSetup(typArchiveSetup, typConnection))
            sSQL.AppendLine("END")
            ' Both builders run before the batch is sent, so a builder failure places its
            ' LogCriticalError call inside the IF or ELSE branch.
            SaveArchiveSetup = typConnection.dbcConnector.ExecSQL(sSQL.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Text values go through Str2SQL and LastRunDate through Date2SQL. Lastupdated comes from the
    ''' server's GetDate() rather than the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ArchiveSetup(ByVal typArchiveSetup As cls_ArchiveSetup, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_ArchiveSetup = ""
        Try
            With typArchiveSetup
                GetSQL_Insert_ArchiveSetup = " INSERT INTO [ArchiveSetup] "
                GetSQL_Insert_ArchiveSetup &= " ( "
                GetSQL_Insert_ArchiveSetup &= "  [ArchiveDatabaseName] "
                GetSQL_Insert_ArchiveSetup &= ", [LinkedServerName] "
                GetSQL_Insert_ArchiveSetup &= ", [LastRunDate] "
                GetSQL_Insert_ArchiveSetup &= ", [Lastupdated] "
                GetSQL_Insert_ArchiveSetup &= ", [LastUserID] "
                GetSQL_Insert_ArchiveSetup &= ", [IPAddress] "
                GetSQL_Insert_ArchiveSetup &= ", [PortNo] "
                GetSQL_Insert_ArchiveSetup &= ", [UserName] "
                GetSQL_Insert_ArchiveSetup &= ", [Password] "
                GetSQL_Insert_ArchiveSetup &= " ) "
                GetSQL_Insert_ArchiveSetup &= " VALUES "
                GetSQL_Insert_ArchiveSetup &= " ( "
                GetSQL_Insert_ArchiveSetup &= "  " & typConnection.dbcConnector.Str2SQL(.ArchiveDatabaseName)
                GetSQL_Insert_ArchiveSetup &= ", " & typConnection.dbcConnector.Str2SQL(.LinkedServerName)
                GetSQL_Insert_ArchiveSetup &= ", " & typConnection.dbcConnector.Date2SQL(.LastRunDate)
                GetSQL_Insert_ArchiveSetup &= ", GetDate() "
                GetSQL_Insert_ArchiveSetup &= ", " & .LastUserID
                GetSQL_Insert_ArchiveSetup &= ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Insert_ArchiveSetup &= ", " & .PortNo
                GetSQL_Insert_ArchiveSetup &= ", " & typConnection.dbcConnector.Str2SQL(.UserName)
                GetSQL_Insert_ArchiveSetup &= ", " & typConnection.dbcConnector.Str2SQL(.Password)


                GetSQL_Insert_ArchiveSetup &= " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_ArchiveSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Lastupdated is always set by the server's GetDate().
    ''' </summary>
    Public Shared Function GetSQL_Update_ArchiveSetup(ByVal typArchiveSetup As cls_ArchiveSetup, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_ArchiveSetup = ""
        Try
            With typArchiveSetup
                GetSQL_Update_ArchiveSetup = " UPDATE [ArchiveSetup] "
                GetSQL_Update_ArchiveSetup &= " SET "
                GetSQL_Update_ArchiveSetup &= " [ArchiveDatabaseName] = " & typConnection.dbcConnector.Str2SQL(.ArchiveDatabaseName)
                GetSQL_Update_ArchiveSetup &= ", [LinkedServerName] = " & typConnection.dbcConnector.Str2SQL(.LinkedServerName)
                'LastRunDate is not posted here
                GetSQL_Update_ArchiveSetup &= ", [Lastupdated] = GetDate() "
                GetSQL_Update_ArchiveSetup &= ", [LastUserID] = " & .LastUserID
                GetSQL_Update_ArchiveSetup &= ", [IPAddress] = " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Update_ArchiveSetup &= ", [PortNo] = " & .PortNo
                GetSQL_Update_ArchiveSetup &= ", [UserName] = " & typConnection.dbcConnector.Str2SQL(.UserName)
                ' A blank Password leaves the stored password as it is. Only a non-empty value is
                ' written.
                If .Password <> "" Then GetSQL_Update_ArchiveSetup &= ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)

            End With
        Catch ex As Exception
            GetSQL_Update_ArchiveSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE matched on the object's ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ArchiveSetup(ByVal typArchiveSetup As cls_ArchiveSetup, ByVal typConnection As IConnectionVars) As String
        Try
            GetSQL_Delete_ArchiveSetup = " DELETE [ArchiveSetup] "
            GetSQL_Delete_ArchiveSetup &= " WHERE "
            GetSQL_Delete_ArchiveSetup &= " [ID] = " & typArchiveSetup.ID
        Catch ex As Exception
            GetSQL_Delete_ArchiveSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM. GetArchiveSetup passes none, so every row is
    ''' selected.
    ''' </summary>
    Public Shared Function GetSQL_ArchiveSetup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            GetSQL_ArchiveSetup = " SELECT "
            GetSQL_ArchiveSetup &= "  [ID] "
            GetSQL_ArchiveSetup &= ", [ArchiveDatabaseName] "
            GetSQL_ArchiveSetup &= ", [LinkedServerName] "
            GetSQL_ArchiveSetup &= ", [LastRunDate] "
            GetSQL_ArchiveSetup &= ", [Lastupdated] "
            GetSQL_ArchiveSetup &= ", [LastUserID] "
            GetSQL_ArchiveSetup &= ", [LastUserID] "
            GetSQL_ArchiveSetup &= ", [IPAddress]  "
            GetSQL_ArchiveSetup &= ", [PortNo] "
            GetSQL_ArchiveSetup &= ", [UserName] "
            GetSQL_ArchiveSetup &= ", [Password] "
            GetSQL_ArchiveSetup &= " FROM [ArchiveSetup] "
            GetSQL_ArchiveSetup &= sCondition
        Catch ex As Exception
            GetSQL_ArchiveSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' If an exception is caught, the function reaches its end without a Return and gives Nothing
    ''' rather than an empty object.
    ''' </summary>
    Public Shared Function GetArchiveSetup(ByVal typConnection As IConnectionVars) As cls_ArchiveSetup
        Try
            Dim sSQL As String
            sSQL = GetSQL_ArchiveSetup(typConnection)
            Return Populate_ArchiveSetup(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

End Class
