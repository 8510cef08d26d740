' Maps rows of the TaskException table to and from cls_TaskException objects by building T-SQL
' text and running it through the connector held in an IConnectionVars. Reads go GetTaskException,
' then GetSQL_TaskException, then GetDataSet, then Populate_TaskException; writes build text with
' a GetSQL_* builder and pass it to ExecSQL. Every method catches its own exceptions and reports
' them to the connection's chlHandler instead of throwing, so callers see failure only as False, a
' default object or a fallback statement. SaveTaskExceptions is the batch path InsertTaskHeader
' uses once the header has its ID.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports CommonLibrary

Public Class clsTaskException

  ''' <summary>
  ''' Fills one object from row lRow (default 0) of the first table. DatasetIsEmpty is three-way:
  ''' isFalse means there are rows to read, ErrorInRoutine is reported, and any other result leaves
  ''' the new object at its defaults, so a lookup with no match returns an empty object rather than
  ''' Nothing.
  ''' </summary>
  Public Shared Function Populate_TaskException(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskException

    Dim typTaskException As New cls_TaskException

    Try
      Dim ictTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If ictTrueFalse = TrueFalseErrorType.isFalse Then
        ' An lRow past the last row, or a DBNull in ID, TaskHeaderID or FileLineNo, throws here;
        ' the catch reports it and the object is returned as far as it was filled.
        With dtsDataset.Tables(0).Rows(lRow)
          typTaskException.ID = .Item("ID")
          typTaskException.TaskHeaderID = .Item("TaskHeaderID")
          typTaskException.FileLineNo = .Item("FileLineNo")
          ' ToString turns a NULL message into an empty string instead of failing the assignment.
          typTaskException.Exception = .Item("Exception").ToString()
        End With
      ElseIf ictTrueFalse = TrueFalseErrorType.ErrorInRoutine Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typTaskException

  End Function

  ''' <summary>
  ''' Rewrites every data column of the row whose ID matches the object. The result starts False, so
  ''' a thrown exception leaves it False; a False from ExecSQL is reported with the connector's last
  ''' error.
  ''' </summary>
  Public Shared Function UpdateTaskException(ByVal typTaskException As cls_TaskException,
                                             ByVal typConnection As IConnectionVars) As Boolean

    UpdateTaskException = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Update_TaskException(typTaskException, typConnection)
      UpdateTaskException = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not UpdateTaskException Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Inserts one row and returns ExecSQL's result; unlike InsertTaskHeader it does not read back
  ''' the new ID, so the object's ID stays as it was.
  ''' </summary>
  Public Shared Function InsertTaskException(ByVal typTaskException As cls_TaskException,
                                             ByVal typConnection As IConnectionVars) As Boolean

    InsertTaskException = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_TaskException(typTaskException, typConnection)
      InsertTaskException = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not InsertTaskException Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Writes all of the header's exceptions in one ExecSQL call. Each object's TaskHeaderID is
  ''' overwritten with the header's ID first, so the header must already hold its database ID.
  ''' Example: two exceptions on header 7 give two INSERT statements, each carrying 7, joined by
  ''' CRLF into one batch.
  ''' </summary>
  Public Shared Function SaveTaskExceptions(ByVal typTaskHeader As cls_TaskHeader,
                                            ByVal typConnection As IConnectionVars) As Boolean

    SaveTaskExceptions = False
    Try
      Dim sSqlScripts As String = String.Empty
      With typTaskHeader

        For Each typException As cls_TaskException In .TaskExceptions
          typException.TaskHeaderID = .ID
          ' If the builder fails, its EXEC LogCriticalError line goes into the batch in place of
          ' that insert.
          sSqlScripts &= GetSQL_Insert_TaskException(typException, typConnection) & vbCrLf
        Next

      End With

      ' An empty list counts as success and sends nothing to the database.
      If sSqlScripts = String.Empty Then
        SaveTaskExceptions = True
      Else
        SaveTaskExceptions = typConnection.dbcConnector.ExecSQL(sSqlScripts)
      End If

      If Not SaveTaskExceptions Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' ID is not in the column list, so its value is left for the database to supply. The numbers are
  ''' concatenated as text, and only the message goes through Str2SQL.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TaskException(ByVal typTaskException As cls_TaskException,
                                                    ByVal typConnection As IConnectionVars) As String

    GetSQL_Insert_TaskException = ""
    Try
      With typTaskException
        GetSQL_Insert_TaskException = " INSERT INTO [TaskException] "
        GetSQL_Insert_TaskException &= " ( "
        GetSQL_Insert_TaskException &= "  [TaskHeaderID] "
        GetSQL_Insert_TaskException &= ", [FileLineNo] "
        GetSQL_Insert_TaskException &= ", [Exception] "
        GetSQL_Insert_TaskException &= " ) "
        GetSQL_Insert_TaskException &= " VALUES "
        GetSQL_Insert_TaskException &= " ( "
        GetSQL_Insert_TaskException &= "  " & .TaskHeaderID
        GetSQL_Insert_TaskException &= ", " & .FileLineNo
        GetSQL_Insert_TaskException &= ", " & typConnection.dbcConnector.Str2SQL(.Exception)
        GetSQL_Insert_TaskException &= " ) "
      End With
    Catch ex As Exception
      ' On failure the caller gets a statement calling LogCriticalError with this method's name,
      ' 'GetSQL_Insert_TaskException', instead of a half-built INSERT.
      GetSQL_Insert_TaskException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Sets all three data columns, TaskHeaderID included, and matches the row only by ID.
  ''' </summary>
  Public Shared Function GetSQL_Update_TaskException(ByVal typTaskException As cls_TaskException,
                                                     ByVal typConnection As IConnectionVars) As String

    GetSQL_Update_TaskException = ""
    Try
      With typTaskException
        GetSQL_Update_TaskException = " UPDATE [TaskException] "
        GetSQL_Update_TaskException &= " SET "
        GetSQL_Update_TaskException &= "  [TaskHeaderID] = " & .TaskHeaderID
        GetSQL_Update_TaskException &= ", [FileLineNo] = " & .FileLineNo
        GetSQL_Update_TaskException &= ", [Exception] = " & typConnection.dbcConnector.Str2SQL(.Exception)
        GetSQL_Update_TaskException &= " WHERE "
        GetSQL_Update_TaskException &= " [ID] "
        GetSQL_Update_TaskException &= " = "
        GetSQL_Update_TaskException &= .ID
      End With
    Catch ex As Exception
      GetSQL_Update_TaskException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Only the object's ID decides which row is removed; its other fields are ignored.
  ''' </summary>
  Public Shared Function GetSQL_Delete_TaskException(ByVal typTaskException As cls_TaskException,
                                                     ByVal typConnection As IConnectionVars) As String

    GetSQL_Delete_TaskException = ""
    Try
      GetSQL_Delete_TaskException = " DELETE [TaskException] "
      GetSQL_Delete_TaskException &= " WHERE "
      GetSQL_Delete_TaskException &= " [ID] = " & typTaskException.ID
    Catch ex As Exception
      GetSQL_Delete_TaskException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' sCondition is appended as given after the FROM clause, whose trailing space lets a clause such
  ''' as "WHERE [ID] = 5" follow directly; an empty condition selects every row. The column list is
  ''' the one Populate_TaskException reads.
  ''' </summary>
  Public Shared Function GetSQL_TaskException(ByVal typConnection As IConnectionVars,
                                              Optional ByVal sCondition As String = "") As String

    GetSQL_TaskException = ""
    Try
      GetSQL_TaskException = " SELECT "
      GetSQL_TaskException &= "  [ID] "
      GetSQL_TaskException &= ", [TaskHeaderID] "
      GetSQL_TaskException &= ", [FileLineNo] "
      GetSQL_TaskException &= ", [Exception] "
      GetSQL_TaskException &= " FROM [TaskException] "
      GetSQL_TaskException &= sCondition
    Catch ex As Exception
      GetSQL_TaskException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Builds the ID filter and hands it to the string overload, e.g. ID 42 becomes " WHERE [ID] =
  ''' 42".
  ''' </summary>
  Public Shared Function GetTaskException(ByVal lTaskExceptionID As Long, ByVal typConnection As IConnectionVars) As cls_TaskException

    GetTaskException = New cls_TaskException
    Try
      GetTaskException = GetTaskException(" WHERE [ID] = " & lTaskExceptionID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Only row 0 of the result is mapped, so extra matches are ignored and no match returns a
  ''' default object.
  ''' </summary>
  Public Shared Function GetTaskException(ByVal sSearchClause As String,
                                          ByVal typConnection As IConnectionVars) As cls_TaskException

    GetTaskException = New cls_TaskException
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_TaskException(typConnection, sSearchClause)
      GetTaskException = Populate_TaskException(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

End Class
