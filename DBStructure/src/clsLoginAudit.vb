' Maps rows of the LoginAudit table to cls_LoginAudit objects and builds the SQL text that
' inserts, deletes, selects and closes those rows. A read goes from GetLoginAudit by ID to the
' search-clause overload, which pairs GetSQL_LoginAudit with Populate_LoginAudit and takes the
' first returned row. Failures are reported through the connection's handler rather than thrown.
' Callers therefore get a default object or False, or, from the SQL builders, an EXEC
' LogCriticalError string that InsertLoginAudit checks for. Login and logout times are taken from
' the database server's clock, not from the object.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsLoginAudit

    ''' <summary>
    '''Function: Populate_LoginAudit
    ''' Purpose: Create an Object based on a DataSet
    ''' Parameters:  
    ''' </summary>
    Public Shared Function Populate_LoginAudit(ByVal dtsDataset As DataSet,
                                                  ByVal typConnection As IConnectionVars,
                                                  Optional ByVal lRow As Long = 0) As cls_LoginAudit
        Dim typLoginAudit As New cls_LoginAudit

        Try
            ' Fields are filled only when the result is False. Any other result returns the new
            ' object with default values, never Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    ' lRow is a zero-based row index; a value past the last row throws, and the
                    ' Catch reports it and returns the default object.
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' CLng throws on a DBNull ID or UserID; the Catch reports it, and the
                        ' object comes back with only the fields filled before that point.
                        typLoginAudit.ID = CLng(.Item("ID"))
                        typLoginAudit.UserID = CLng(.Item("UserID"))
                        typLoginAudit.IPAddress = .Item("IPAddress").ToString
                        typLoginAudit.MachineName = .Item("MachineName").ToString
                        ' Null times are skipped, so the properties keep their defaults instead of
                        ' failing the assignment.
                        If Not IsDBNull(.Item("LoginTime")) Then
                            typLoginAudit.LoginTime = .Item("LoginTime")
                        End If
                        typLoginAudit.VersionNumber = .Item("VersionNumber").ToString
                        If Not IsDBNull(.Item("LogoutTime")) Then
                            typLoginAudit.LogoutTime = .Item("LogoutTime")
                        End If
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Populate_LoginAudit = typLoginAudit
    End Function

    ''' <summary>
    '''Function: InsertLoginAudit
    ''' Purpose: Insert the passed typLoginAudit into the database
    ''' Parameters: ByVal typLoginAudit As cls_LoginAudit
    ''' </summary>
    Public Shared Function InsertLoginAudit(ByVal typLoginAudit As cls_LoginAudit, ByVal typConnection As IConnectionVars) As Boolean

        InsertLoginAudit = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_LoginAudit(typLoginAudit, typConnection)

            ' A build failure has already been reported and its text only logs, so it never counts
            ' as an insert.
            Dim bBuilt As Boolean = Not sSQL.StartsWith("EXEC LogCriticalError ")

            ' ExecSQL runs before bBuilt is checked, so the LogCriticalError text is still
            ' executed; bBuilt only forces the result to False.
            InsertLoginAudit = typConnection.dbcConnector.ExecSQL(sSQL) AndAlso bBuilt

            ' Reports the connector's last exception only when a properly built statement failed
            ' to run.
            If Not InsertLoginAudit AndAlso bBuilt Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    '''Function: LogOut
    ''' Purpose: Logs the User Out of the DB
    ''' Parameters: 
    ''' </summary>
    Public Shared Function LogOut(ByVal lLoginAuditID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""


            ' The logout time is stamped with the server clock on the row with this ID.
            sSQL = "UPDATE LoginAudit SET [LogoutTime] = GetDate()" & _
                " WHERE ID =" & lLoginAuditID

            ' An exception skips this assignment, leaving the return value at its Boolean default,
            ' False.
            LogOut = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    '''Function: GetSQL_Insert_LoginAudit
    ''' Purpose: Generate the INSERT SQL string from the passed typLoginAudit object
    ''' Parameters:  ByVal typLoginAudit As cls_LoginAudit
    ''' </summary>
    Public Shared Function GetSQL_Insert_LoginAudit(ByVal typLoginAudit As cls_LoginAudit,
                                                      ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_LoginAudit = ""

        Try
            With typLoginAudit
                GetSQL_Insert_LoginAudit = " INSERT INTO [LoginAudit] "
                GetSQL_Insert_LoginAudit &= " ( "
                ' The column list and the VALUES list below must stay in the same order, one value
                ' per column.
                GetSQL_Insert_LoginAudit &= "  [UserID] "
                GetSQL_Insert_LoginAudit &= ", [IPAddress] "
                GetSQL_Insert_LoginAudit &= ", [MachineName] "
                GetSQL_Insert_LoginAudit &= ", [LoginTime] "
                GetSQL_Insert_LoginAudit &= ", [VersionNumber] "
                GetSQL_Insert_LoginAudit &= ", [LogoutTime] "
                GetSQL_Insert_LoginAudit &= ", [ScreenWidth] "
                GetSQL_Insert_LoginAudit &= ", [ScreenHeight] "
                GetSQL_Insert_LoginAudit &= " ) "
                GetSQL_Insert_LoginAudit &= " VALUES "
                GetSQL_Insert_LoginAudit &= " ( "
                GetSQL_Insert_LoginAudit &= "  " & .UserID
                GetSQL_Insert_LoginAudit &= ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                GetSQL_Insert_LoginAudit &= ", " & typConnection.dbcConnector.Str2SQL(.MachineName)
                ' LoginTime is always the server's getdate(), so the object's own LoginTime is
                ' never written.
                GetSQL_Insert_LoginAudit &= ", getdate()"
                GetSQL_Insert_LoginAudit &= ", " & typConnection.dbcConnector.Str2SQL(.VersionNumber)
                GetSQL_Insert_LoginAudit &= ", " & typConnection.dbcConnector.Date2SQL(.LogoutTime)
                ' Screen size is read from the primary screen of the machine that builds the
                ' statement; these two columns are written but are not selected by
                ' GetSQL_LoginAudit.
                GetSQL_Insert_LoginAudit &= ", " & System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                GetSQL_Insert_LoginAudit &= ", " & System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                GetSQL_Insert_LoginAudit &= " ) "

            End With
        Catch ex As Exception
            ' On failure the caller gets this EXEC text instead of an INSERT; InsertLoginAudit
            ' recognises it by its prefix, so the two texts must agree.
            GetSQL_Insert_LoginAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''Function: GetSQL_Delete_LoginAudit
    ''' Purpose: Generate the DELETE SQL string from the passed typLoginAudit object
    ''' Parameters:  ByVal typLoginAudit As cls_LoginAudit
    ''' </summary>
    Public Shared Function GetSQL_Delete_LoginAudit(ByVal typLoginAudit As cls_LoginAudit,
                                                      ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_LoginAudit = ""

        Try
            ' Only builds the statement, which the caller must run; the row is matched by ID
            ' alone.
            GetSQL_Delete_LoginAudit = " DELETE [LoginAudit] "
            GetSQL_Delete_LoginAudit &= " WHERE "
            GetSQL_Delete_LoginAudit &= " [ID] = " & typLoginAudit.ID
        Catch ex As Exception
            GetSQL_Delete_LoginAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''Function: GetSQL_LoginAudit
    ''' Purpose: Generate the SELECT SQL query for cls_LoginAudits
    ''' Parameters:
    ''' </summary>
    Public Shared Function GetSQL_LoginAudit(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_LoginAudit = ""

        Try
            GetSQL_LoginAudit = " SELECT "
            ' Populate_LoginAudit reads exactly these seven columns by name, so dropping one here
            ' makes it throw.
            GetSQL_LoginAudit &= "  [ID] "
            GetSQL_LoginAudit &= ", [UserID] "
            GetSQL_LoginAudit &= ", [IPAddress] "
            GetSQL_LoginAudit &= ", [MachineName] "
            GetSQL_LoginAudit &= ", [LoginTime] "
            GetSQL_LoginAudit &= ", [VersionNumber] "
            GetSQL_LoginAudit &= ", [LogoutTime] "
            GetSQL_LoginAudit &= " FROM [LoginAudit] "
            ' The condition is appended as given after FROM, so it must carry its own leading
            ' space and keyword, e.g. " WHERE [ID] = 5"; the default empty string selects every
            ' row.
            GetSQL_LoginAudit &= sCondition

        Catch ex As Exception
            GetSQL_LoginAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''Function: GetLoginAudit
    ''' Purpose: Populate the typLoginAudit object with the object that has the passed ID
    ''' Parameters: 
    ''' </summary>
    Public Shared Function GetLoginAudit(ByVal lLoginAuditID As Long, ByVal typConnection As IConnectionVars) As cls_LoginAudit
        Dim typLoginAudit As New cls_LoginAudit
        Try
            ' For ID 42 this passes " WHERE [ID] = 42" to the String overload; when no row
            ' matches, the result is an object with default values.
            typLoginAudit = GetLoginAudit(" WHERE [ID] = " & lLoginAuditID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetLoginAudit = typLoginAudit
    End Function

    ''' <summary>
    '''Function: GetLoginAudit
    ''' Purpose: Populate the typLoginAudit object with the top object that matches the search condition
    ''' Parameters: 
    ''' </summary>
    Public Shared Function GetLoginAudit(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_LoginAudit
        Dim typLoginAudit As New cls_LoginAudit

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_LoginAudit(typConnection, sSearchClause)

            ' Populate is called with row 0, so when several rows match, the first one the
            ' database returns is used; the query has no ORDER BY.
            typLoginAudit = Populate_LoginAudit(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetLoginAudit = typLoginAudit

    End Function

End Class
