''' <summary>
''' These are shared helpers for the ComPortCommands table. The one instance member, GetDetails,
''' serves AdvancedTextBox lookups and takes its database access from the handler passed in, not
''' from IConnectionVars.
''' </summary>
Public Class clsComPortCommands
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Takes a datset and a row index, fills a new ComPortCommands entity (object) and returns it.
    ''' The DataSet is usally populated by a stored procedure, view or SQL statement.
    ''' </summary>
    ''' <param name="dtsDataset">The has to contain a ComPortCommands table and have at least one row with data.</param>
    ''' <param name="typConnection">The connection to the database to use. It also contains a connection specific error handler.</param>
    ''' <param name="lRow">This optional parameter is set to 0 (zero) by default. It contains the row of the dataset to read.</param>
    ''' <returns>Returns a fully populated entity (object) from the dataset.</returns>
    Public Shared Function Populate_ComPortCommands(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_ComPortCommands

        ' The entity is created before the Try, so the caller always gets an object back, never
        ' Nothing, even when loading fails.
        Dim typComPortCommands As New LANTAVIA.Entities.cls_ComPortCommands
        Dim drwDataRow As DataRow

        Try

            ' DatasetIsEmpty is three-valued: False means rows exist, True means empty, and Error
            ' means the check failed. An empty DataSet is not reported and yields the default
            ' entity.
            Dim typStatus As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typStatus <> LANTAVIA.Enums.TrueFalseErrorType.Error Then
                If typStatus = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    ' Only Tables(0) is read. An lRow beyond the row count throws, and that
                    ' exception is reported by the Catch.
                    drwDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    ' CLng and CInt throw on a NULL in ID, BufferSize, UserID or Active, while
                    ' ToString turns a NULL text column into "". Only LastUpdated and Created are
                    ' guarded.
                    typComPortCommands.ID = CLng(drwDataRow("ID"))
                    typComPortCommands.Code = drwDataRow("Code").ToString
                    typComPortCommands.Description = drwDataRow("Description").ToString
                    typComPortCommands.ComPort = drwDataRow("ComPort").ToString
                    typComPortCommands.BaudRate = drwDataRow("BaudRate").ToString
                    typComPortCommands.Databits = drwDataRow("Databits").ToString
                    typComPortCommands.Parity = drwDataRow("Parity").ToString
                    typComPortCommands.StopBits = drwDataRow("StopBits").ToString
                    typComPortCommands.BufferSize = CInt(drwDataRow("BufferSize"))
                    typComPortCommands.ComMessage = drwDataRow("ComMessage").ToString
                    typComPortCommands.UserID = CLng(drwDataRow("UserID"))
                    If Not IsDBNull(drwDataRow("LastUpdated")) Then typComPortCommands.LastUpdated = CDate(drwDataRow("LastUpdated"))
                    If Not IsDBNull(drwDataRow("Created")) Then typComPortCommands.Created = CDate(drwDataRow("Created"))
                    typComPortCommands.Active = CType(CInt(drwDataRow("Active")), LANTAVIA.Enums.YesNoType)

                    drwDataRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typComPortCommands

    End Function
    ''' <summary>
    ''' Takes an entity (object) and the connection and executes the necessary SQL statement to update 
    ''' the corresponding record in the database. The ID property needs to be set and valid.
    ''' </summary>
    ''' <param name="typComPortCommands">The ComPortCommands entity (object) to save.</param>
    ''' <param name="typConnection">The connection to the database to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns true if successful and false if not.</returns>
    Public Shared Function UpdateComPortCommands(ByVal typComPortCommands As LANTAVIA.Entities.cls_ComPortCommands, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_ComPortCommands(typComPortCommands, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            ' When ExecSQL fails, its stored exception is reported here. A builder that returned
            ' "" still reaches ExecSQL.
            If (bReturnValue = False) Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function
    ''' <summary>
    ''' Takes a populated entity (object) and inserts it into the database.
    ''' </summary>
    ''' <param name="typComPortCommands">The ComPortCommands entity (object) to save.</param>
    ''' <param name="typConnection">The connection to the database to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns true if successful and false if not.</returns>
    Public Shared Function InsertComPortCommands(ByVal typComPortCommands As LANTAVIA.Entities.cls_ComPortCommands, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Insert_ComPortCommands(typComPortCommands, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            ' When ExecSQL fails, its stored exception is reported here. A builder that returned
            ' "" still reaches ExecSQL.
            If (bReturnValue = False) Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function
    ''' <summary>
    ''' Takes a knowingly incomplete ComPortCommands entity (object) and adds the correct SQL statement in order
    ''' to update the corresponding record in the database. 
    ''' </summary>
    ''' <param name="typComPortCommands">The ComPortCommands entity (object) to save.</param>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns a SQL if successful. If not, then "" is returned.</returns>
    Public Shared Function GetSQL_Update_ComPortCommands(ByVal typComPortCommands As LANTAVIA.Entities.cls_ComPortCommands, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typComPortCommands

                ' Only Code and Description are required. The checks run in this order, so only
                ' the first failure is reported and "" is returned.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [ComPortCommands] "
                sSQL += " SET "
                sSQL += "  [Code] = " & (typConnection.dbcConnector.Str2SQL(.Code))
                sSQL += ", [Description] = " & (typConnection.dbcConnector.Str2SQL(.Description))
                sSQL += ", [ComPort] = " & (typConnection.dbcConnector.Str2SQL(.ComPort))
                sSQL += ", [BaudRate] = " & (typConnection.dbcConnector.Str2SQL(.BaudRate))
                sSQL += ", [Databits] = " & (typConnection.dbcConnector.Str2SQL(.Databits))
                sSQL += ", [Parity] = " & (typConnection.dbcConnector.Str2SQL(.Parity))
                sSQL += ", [StopBits] = " & (typConnection.dbcConnector.Str2SQL(.StopBits))
                ' BufferSize, UserID and ID are numeric and are written unquoted. Every text field
                ' goes through Str2SQL.
                sSQL += ", [BufferSize] = " & (.BufferSize.ToString)
                sSQL += ", [ComMessage] = " & (typConnection.dbcConnector.Str2SQL(.ComMessage))
                sSQL += ", [UserID] = " & (.UserID.ToString)
                ' The server clock sets LastUpdated, so the entity's LastUpdated is ignored.
                ' Created is not part of the update, so it keeps its inserted value.
                sSQL += ", [LastUpdated] = getdate() "
                ' CStr writes the enum's numeric value. ToString would write its name instead.
                sSQL += ", [Active] = " & CStr(.Active)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += .ID.ToString

            End With

        Catch ex As Exception
            ' On an exception this returns an EXEC LogCriticalError statement naming this method,
            ' not "". A caller that runs the result therefore executes that procedure instead of
            ' the update.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Takes a knowingly incomplete ComPortCommands entity (object) and adds the correct SQL statement in order
    ''' to create a new record in the database. 
    ''' </summary>
    ''' <param name="typComPortCommands">The ComPortCommands entity (object) to save.</param>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns a SQL if successful. If not, then "" is returned.</returns>
    Public Shared Function GetSQL_Insert_ComPortCommands(ByVal typComPortCommands As LANTAVIA.Entities.cls_ComPortCommands, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typComPortCommands

                ' Only Code and Description are required. The checks run in this order, so only
                ' the first failure is reported and "" is returned.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [ComPortCommands] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [ComPort] "
                sSQL += ", [BaudRate] "
                sSQL += ", [Databits] "
                sSQL += ", [Parity] "
                sSQL += ", [StopBits] "
                sSQL += ", [BufferSize] "
                sSQL += ", [ComMessage] "
                sSQL += ", [UserID] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [Created] "
                sSQL += ", [Active] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & (typConnection.dbcConnector.Str2SQL(.Code))
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.Description))
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.ComPort))
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.BaudRate))
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.Databits))
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.Parity))
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.StopBits))
                sSQL += ", " & (.BufferSize.ToString)
                sSQL += ", " & (typConnection.dbcConnector.Str2SQL(.ComMessage))
                sSQL += ", " & (.UserID.ToString)
                ' LastUpdated and Created both come from the server clock at insert time. Any
                ' values set on the entity are ignored.
                sSQL += ", getdate() "
                sSQL += ", getdate() "
                sSQL += ", " & CStr(.Active)
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On an exception the returned text is an EXEC LogCriticalError statement, not "".
            ' InsertComPortCommands passes it straight to ExecSQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Takes a incomplete ComPortCommands entity (object) and adds the correct SQL statement in order
    ''' to delete the record in the database with the same ID.
    ''' </summary>
    ''' <param name="typComPortCommands">The ComPortCommands entity (object) to delete.</param>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns a SQL if successful. If not, then "" is returned.</returns>
    Public Shared Function GetSQL_Delete_ComPortCommands(ByVal typComPortCommands As LANTAVIA.Entities.cls_ComPortCommands, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            ' No field is checked here. The ID alone selects the row to delete.
            sSQL = " DELETE [ComPortCommands] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & (typComPortCommands.ID.ToString)

        Catch ex As Exception
            ' The fallback here is the same EXEC LogCriticalError statement as in the update and
            ' insert builders.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Takes a connection and returns a valid SQL which contains all 
    ''' the ComPortCommands fields for all the records filtered by the condition which can be omitted.
    ''' </summary>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <param name="sCondition">This optional parameter can be used to set a filtering condition.</param>
    ''' <returns>Returns a SQL if successful. If not, then "" is returned.</returns>
    Public Shared Function GetSQL_ComPortCommands(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL = ""

        Try

            ' This column list must contain every column that Populate_ComPortCommands reads. A
            ' missing column makes Populate throw, and it then returns an unfilled entity.
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [ComPort] "
            sSQL += ", [BaudRate] "
            sSQL += ", [Databits] "
            sSQL += ", [Parity] "
            sSQL += ", [StopBits] "
            sSQL += ", [BufferSize] "
            sSQL += ", [ComMessage] "
            sSQL += ", [UserID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [Created] "
            sSQL += ", [Active] "
            sSQL += " FROM [ComPortCommands] "
            ' The condition is appended as given. It must supply its own leading space and
            ' keyword, as in " WHERE [ID] = 5".
            sSQL += sCondition

        Catch ex As Exception
            ' The fallback text is an EXEC statement rather than a SELECT, so a caller filling a
            ' DataSet from it gets no ComPortCommands rows.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Takes a ComPortCommands ID and a connection and returns a fully populated ComPortCommands entity (object) 
    ''' of the specified record.
    ''' </summary>
    ''' <param name="lComPortCommandsID">The unique ComPortCommands ID.</param>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns a fully populated ComPortCommands entity (object).</returns>
    Public Shared Function GetComPortCommands(ByVal lComPortCommandsID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ComPortCommands

        Dim typComPortCommands As New LANTAVIA.Entities.cls_ComPortCommands

        Try
            ' This builds the WHERE clause used by the string overload, which returns a default
            ' entity when no row matches.
            typComPortCommands = GetComPortCommands(" WHERE [ID] = " & lComPortCommandsID.ToString, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typComPortCommands

    End Function
    ''' <summary>
    ''' Takes a search clause and returns a fully populated ComPortCommands entity (object).
    ''' </summary>
    ''' <param name="sSearchClause">The search clause the get the data from the database.</param>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <returns>Returns a fully populated ComPortCommands entity (object).</returns>
    Public Shared Function GetComPortCommands(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ComPortCommands

        Dim typComPortCommands As New LANTAVIA.Entities.cls_ComPortCommands
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_ComPortCommands(typConnection, sSearchClause)
            ' Populate reads row 0 only. A clause that matches several rows returns whichever
            ' comes first, because the query has no ORDER BY.
            typComPortCommands = Populate_ComPortCommands(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typComPortCommands

    End Function
    ''' <summary>
    ''' Takes an ComPortCommands Code and a connection and checks if the code already exist in the database excluding
    ''' an optional ID (for cases of updating for instance).
    ''' </summary>
    ''' <param name="sCode">The codeter to check.</param>
    ''' <param name="typConnection">The connection to use. It also contains a connection specific error handler.</param>
    ''' <param name="lExceptID">This optional parameter can be used to check for updating purposes.</param>
    ''' <returns>Returns true if the ComPortCommands codeter exists and false if not.</returns>
    Public Shared Function IsExist_ComPortCommands(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Dim sSQL = ""
        Dim sCondition As String = ""

        Try

            ' ID <> lExceptID leaves out the record being edited. The default of 0 checks all
            ' records except one with ID 0.
            sCondition = " WHERE Code = " & (typConnection.dbcConnector.Str2SQL(sCode))
            sCondition += " AND ID <> " & lExceptID.ToString
            sSQL = GetSQL_ComPortCommands(typConnection, sCondition)

            Dim dtsCodeter As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsCodeter))
                ' A failed lookup counts as "exists", so callers that block duplicates also refuse
                ' to save when the check cannot run.
                Case = LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case = LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
                Case = LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This is reached only after an exception, which is likewise treated as "exists".
        Return True

    End Function

#Region " AdvancedTextBox Implementation "
    ''' <summary>
    ''' Looks up a single ComPortCommands record by ID, code or description and returns its ID, code and description.
    ''' </summary>
    ''' <returns>Returns true if exactly one record was found and false if not.</returns>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""

            ' For any search but ID, the query is wrapped so at most two matching rows come back.
            ' Two rows are enough to tell that the match is not unique without reading the whole
            ' set. For example, three records sharing a description return two rows, and the call
            ' returns False.
            If (eSearch <> AdvancedTextBox.eSearchField.eID) Then sSQL += " SELECT TOP 2 * FROM ("
            sSQL += " SELECT "
            sSQL += "  [ComPortCommands].[ID] "
            sSQL += ", [ComPortCommands].[Code] "
            sSQL += ", [ComPortCommands].[Description] "
            sSQL += " FROM [ComPortCommands] "

            Select Case eSearch
                Case AdvancedTextBox.eSearchField.eID
                    sSQL += " WHERE [ComPortCommands].[ID] = " & lID.ToString
                Case Else
                    ' The derived table is aliased [ComPortCommands] so the outer WHERE can name
                    ' Code and Description without a table prefix. If eSearch is neither eCode nor
                    ' eDescription, the statement ends in a bare WHERE and takes the Error path.
                    sSQL += " ) As [ComPortCommands] "
                    sSQL += " WHERE "
                    Select Case eSearch
                        Case AdvancedTextBox.eSearchField.eCode
                            sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                        Case AdvancedTextBox.eSearchField.eDescription
                            sSQL += " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                    End Select
            End Select

            Dim dtsComPortCommands As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsComPortCommands)
                Case = LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case = LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case = LANTAVIA.Enums.TrueFalseErrorType.False
                    ' The ByRef lID, sCode and sDescription are overwritten only when exactly one
                    ' row matched. On every other outcome they keep the caller's values.
                    If dtsComPortCommands.Tables(0).Rows.Count > 1 Then Return False
                    ' CStr throws on a NULL Code or Description. That exception is reported by the
                    ' Catch and the call returns False.
                    sCode = CStr(dtsComPortCommands.Tables(0).Rows(0)("Code"))
                    sDescription = CStr(dtsComPortCommands.Tables(0).Rows(0)("Description"))
                    lID = CLng(dtsComPortCommands.Tables(0).Rows(0)("ID"))
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

End Class
