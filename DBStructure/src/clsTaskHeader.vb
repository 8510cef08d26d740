' Maps rows of the TaskHeader table to and from cls_TaskHeader objects with the same build,
' populate and execute pattern as the TaskException mapping, reporting every failure to the
' connection's chlHandler rather than throwing. InsertTaskHeader ties the two tables together: it
' inserts the header, reads the new identity into the object, then hands the object to
' clsTaskException.SaveTaskExceptions so each child row points at that ID. Reads return only
' header fields; nothing here fills the header's TaskExceptions list.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports CommonLibrary

Public Class clsTaskHeader

  ''' <summary>
  ''' Reads row lRow of the first table; an empty result leaves the returned object at its defaults,
  ''' and ErrorInRoutine is reported instead of mapped.
  ''' </summary>
  Public Shared Function Populate_TaskHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskHeader

    Dim typTaskHeader As New cls_TaskHeader

    Try
      Dim ictTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If ictTrueFalse = TrueFalseErrorType.isFalse Then
        With dtsDataset.Tables(0).Rows(lRow)
          typTaskHeader.ID = .Item("ID")
          typTaskHeader.TaskTypeID = .Item("TaskTypeID")
          typTaskHeader.TaskScheduleID = .Item("TaskScheduleID")
          ' The two timestamps are the only columns checked for DBNull; when NULL they keep
          ' whatever default cls_TaskHeader gives them, while a NULL in any plain numeric column
          ' throws and is reported by the catch, returning a partly filled object.
          If Not IsDBNull(.Item("ProcessStart")) Then
            typTaskHeader.ProcessStart = .Item("ProcessStart")
          End If
          If Not IsDBNull(.Item("ProcessEnd")) Then
            typTaskHeader.ProcessEnd = .Item("ProcessEnd")
          End If
          ' ToString maps a NULL FileName or Report to an empty string.
          typTaskHeader.FileName = .Item("FileName").ToString()
          typTaskHeader.Processed = .Item("Processed")
          typTaskHeader.Exceptions = .Item("Exceptions")
          typTaskHeader.Warnings = .Item("Warnings")
          typTaskHeader.Report = .Item("Report").ToString()
          typTaskHeader.StatusID = .Item("StatusID")
        End With
      ElseIf ictTrueFalse = TrueFalseErrorType.ErrorInRoutine Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typTaskHeader

  End Function

  ''' <summary>
  ''' Writes the whole header back by ID; its exception rows are not touched.
  ''' </summary>
  Public Shared Function UpdateTaskHeader(ByVal typTaskHeader As cls_TaskHeader,
                                          ByVal typConnection As IConnectionVars) As Boolean

    UpdateTaskHeader = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Update_TaskHeader(typTaskHeader, typConnection)
      UpdateTaskHeader = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not UpdateTaskHeader Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Two separate ExecSQL calls are made, the header first and then the exception batch, so the
  ''' header row stays in the table with its ID set on the object even when the batch fails and
  ''' False is returned.
  ''' </summary>
  Public Shared Function InsertTaskHeader(ByVal typTaskHeader As cls_TaskHeader,
                                          ByVal typConnection As IConnectionVars) As Boolean

    InsertTaskHeader = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_TaskHeader(typTaskHeader, typConnection)
      InsertTaskHeader = typConnection.dbcConnector.ExecSQL(sSQL)
      ' The new ID is read straight after the header insert and before the exception batch, which
      ' needs it for TaskHeaderID. It is read whether or not there are exceptions.
      If InsertTaskHeader Then
        typTaskHeader.ID = typConnection.dbcConnector.Identity()
      End If
      ' With no exceptions, the header insert's result is the final result.
      If InsertTaskHeader AndAlso typTaskHeader.TaskExceptions.Count > 0 Then
        InsertTaskHeader = clsTaskException.SaveTaskExceptions(typTaskHeader, typConnection)
      End If
      ' A failed exception batch has already been reported inside SaveTaskExceptions, so it is
      ' reported a second time here.
      If Not InsertTaskHeader Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' ID is omitted so the database supplies it, and InsertTaskHeader then reads it through
  ''' Identity. Dates go through Date2SQL and text through Str2SQL, while the IDs and the Processed,
  ''' Exceptions and Warnings counts are concatenated as text.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TaskHeader(ByVal typTaskHeader As cls_TaskHeader,
                                                  ByVal typConnection As IConnectionVars) As String

    GetSQL_Insert_TaskHeader = ""
    Try
      With typTaskHeader
        GetSQL_Insert_TaskHeader = " INSERT INTO [TaskHeader] "
        GetSQL_Insert_TaskHeader &= " ( "
        GetSQL_Insert_TaskHeader &= "  [TaskTypeID] "
        GetSQL_Insert_TaskHeader &= ", [TaskScheduleID] "
        GetSQL_Insert_TaskHeader &= ", [ProcessStart] "
        GetSQL_Insert_TaskHeader &= ", [ProcessEnd] "
        GetSQL_Insert_TaskHeader &= ", [FileName] "
        GetSQL_Insert_TaskHeader &= ", [Processed] "
        GetSQL_Insert_TaskHeader &= ", [Exceptions] "
        GetSQL_Insert_TaskHeader &= ", [Warnings] "
        GetSQL_Insert_TaskHeader &= ", [Report] "
        GetSQL_Insert_TaskHeader &= ", [StatusID] "
        GetSQL_Insert_TaskHeader &= " ) "
        GetSQL_Insert_TaskHeader &= " VALUES "
        GetSQL_Insert_TaskHeader &= " ( "
        GetSQL_Insert_TaskHeader &= "  " & .TaskTypeID
        GetSQL_Insert_TaskHeader &= ", " & .TaskScheduleID
        GetSQL_Insert_TaskHeader &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessStart)
        GetSQL_Insert_TaskHeader &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessEnd)
        GetSQL_Insert_TaskHeader &= ", " & typConnection.dbcConnector.Str2SQL(.FileName)
        GetSQL_Insert_TaskHeader &= ", " & .Processed
        GetSQL_Insert_TaskHeader &= ", " & .Exceptions
        GetSQL_Insert_TaskHeader &= ", " & .Warnings
        GetSQL_Insert_TaskHeader &= ", " & typConnection.dbcConnector.Str2SQL(.Report)
        GetSQL_Insert_TaskHeader &= ", " & .StatusID
        GetSQL_Insert_TaskHeader &= " ) "
      End With
    Catch ex As Exception
      ' The fallback is an EXEC LogCriticalError statement naming this method, so running the
      ' result logs the failure rather than a partial insert.
      GetSQL_Insert_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  Public Shared Function GetSQL_Update_TaskHeader(ByVal typTaskHeader As cls_TaskHeader,
                                                  ByVal typConnection As IConnectionVars) As String

    GetSQL_Update_TaskHeader = ""
    Try
      With typTaskHeader
        ' Only the update checks FileName; in Visual Basic a Nothing string also equals "", so a
        ' missing name is rejected too. The function then returns an empty string and no UPDATE is
        ' built, while the insert builder accepts an empty name.
        If .FileName = "" Then
          typConnection.chlHandler.Err_Handler(
            System.Reflection.MethodBase.GetCurrentMethod.Name, "[FileName] cannot be empty.", MsgBoxStyle.Critical)
          Exit Function
        End If
        GetSQL_Update_TaskHeader = " UPDATE [TaskHeader] "
        GetSQL_Update_TaskHeader &= " SET "
        GetSQL_Update_TaskHeader &= "  [TaskTypeID] = " & .TaskTypeID
        GetSQL_Update_TaskHeader &= ", [TaskScheduleID] = " & .TaskScheduleID
        GetSQL_Update_TaskHeader &= ", [ProcessStart] = " & typConnection.dbcConnector.Date2SQL(.ProcessStart)
        GetSQL_Update_TaskHeader &= ", [ProcessEnd] = " & typConnection.dbcConnector.Date2SQL(.ProcessEnd)
        GetSQL_Update_TaskHeader &= ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
        GetSQL_Update_TaskHeader &= ", [Processed] = " & .Processed
        GetSQL_Update_TaskHeader &= ", [Exceptions] = " & .Exceptions
        GetSQL_Update_TaskHeader &= ", [Warnings] = " & .Warnings
        GetSQL_Update_TaskHeader &= ", [Report] = " & typConnection.dbcConnector.Str2SQL(.Report)
        GetSQL_Update_TaskHeader &= ", [StatusID] = " & .StatusID
        GetSQL_Update_TaskHeader &= " WHERE "
        GetSQL_Update_TaskHeader &= " [ID] "
        GetSQL_Update_TaskHeader &= " = "
        ' The row is matched only by ID, so the object must carry the ID read back by
        ' InsertTaskHeader or loaded by GetTaskHeader.
        GetSQL_Update_TaskHeader &= .ID
      End With
    Catch ex As Exception
      GetSQL_Update_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  Public Shared Function GetSQL_Delete_TaskHeader(ByVal typTaskHeader As cls_TaskHeader,
                                                  ByVal typConnection As IConnectionVars) As String

    GetSQL_Delete_TaskHeader = ""
    Try
      ' Removes only the header row by ID; nothing here deletes its TaskException rows.
      GetSQL_Delete_TaskHeader = " DELETE [TaskHeader] "
      GetSQL_Delete_TaskHeader &= " WHERE "
      GetSQL_Delete_TaskHeader &= " [ID] = " & typTaskHeader.ID
    Catch ex As Exception
      GetSQL_Delete_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' sCondition is appended verbatim after the FROM clause. The column list matches the names
  ''' Populate_TaskHeader reads, so adding a column means changing both.
  ''' </summary>
  Public Shared Function GetSQL_TaskHeader(ByVal typConnection As IConnectionVars,
                                           Optional ByVal sCondition As String = "") As String

    GetSQL_TaskHeader = ""
    Try
      GetSQL_TaskHeader = " SELECT "
      GetSQL_TaskHeader &= "  [ID] "
      GetSQL_TaskHeader &= ", [TaskTypeID] "
      GetSQL_TaskHeader &= ", [TaskScheduleID] "
      GetSQL_TaskHeader &= ", [ProcessStart] "
      GetSQL_TaskHeader &= ", [ProcessEnd] "
      GetSQL_TaskHeader &= ", [FileName] "
      GetSQL_TaskHeader &= ", [Processed] "
      GetSQL_TaskHeader &= ", [Exceptions] "
      GetSQL_TaskHeader &= ", [Warnings] "
      GetSQL_TaskHeader &= ", [Report] "
      GetSQL_TaskHeader &= ", [StatusID] "
      GetSQL_TaskHeader &= " FROM [TaskHeader] "
      GetSQL_TaskHeader &= sCondition
    Catch ex As Exception
      GetSQL_TaskHeader = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Delegates to the string overload with a WHERE on ID, e.g. 12 gives " WHERE [ID] = 12"; an ID
  ''' with no row yields a default header.
  ''' </summary>
  Public Shared Function GetTaskHeader(ByVal lTaskHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_TaskHeader

    GetTaskHeader = New cls_TaskHeader
    Try
      GetTaskHeader = GetTaskHeader(" WHERE [ID] = " & lTaskHeaderID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Maps only the first matching row and leaves TaskExceptions as a new object has it, so
  ''' exceptions must be fetched separately.
  ''' </summary>
  Public Shared Function GetTaskHeader(ByVal sSearchClause As String,
                                       ByVal typConnection As IConnectionVars) As cls_TaskHeader

    GetTaskHeader = New cls_TaskHeader
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_TaskHeader(typConnection, sSearchClause)
      GetTaskHeader = Populate_TaskHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

End Class
