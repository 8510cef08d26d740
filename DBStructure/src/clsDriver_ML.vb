' Builds and runs SQL for TMS_Driver_ML, which holds a driver's text fields (employee number,
' name, position, comments, notes) as one row per driver and language. The language is always
' taken from typConnection.chlHandler.Language.CurrentLanguageID rather than from the driver
' object. As a result, inserts, updates and the existence check all act on the row of the current
' language only, and the delete removes every language. Update_TMS_Driver_ML is the entry point
' that writes: it asks IsExist_TMS_Driver_ML whether the row for this driver and language exists,
' then runs either the update or the insert statement. The SQL builders return a LogCriticalError
' call when building fails.
Imports System.Data.SqlClient
Imports LANTAVIA.Enums
Imports LANTAVIA.DTC.Interfaces

Public Class clsDriver_ML

  ''' <summary>
  ''' Takes a full driver object, not a separate ML type. The driver's ID is written to DriverID and
  ''' the session's current language to LanguageID. The ML row's own ID is left for the table to
  ''' supply.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TMS_Driver_ML(ByVal typTMS_Driver_ML As LANTAVIA.Entities.cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typTMS_Driver_ML
        sSQL = " INSERT INTO [TMS_Driver_ML] "
        sSQL &= " ( "
        sSQL &= "  [EmployeeNo] "
        sSQL &= ", [Name] "
        sSQL &= ", [Position] "
        sSQL &= ", [Comments] "
        sSQL &= ", [EmployeeNotes] "
        sSQL &= ", [DriverID] "
        sSQL &= ", [LanguageID] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Position)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comments)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
        sSQL &= ", " & CStr(.ID)
        ' The language comes from the connection's handler, so the same driver saved under two
        ' session languages produces two separate rows.
        sSQL &= ", " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
        sSQL &= " ) "
      End With
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Only the five text columns are set. DriverID and LanguageID identify the row, so the same
  ''' driver's rows in other languages are left unchanged.
  ''' </summary>
  Public Shared Function GetSQL_Update_TMS_Driver_ML(ByVal typTMS_Driver_ML As LANTAVIA.Entities.cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typTMS_Driver_ML
        sSQL = " UPDATE [TMS_Driver_ML] "
        sSQL &= " SET "
        sSQL &= " [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo) & ", "
        sSQL &= " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
        sSQL &= " [Position] = " & typConnection.dbcConnector.Str2SQL(.Position) & ", "
        sSQL &= " [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments) & ", "
        ' This last assignment ends with a space instead of a comma, so the SET list closes
        ' cleanly before WHERE.
        sSQL &= " [EmployeeNotes] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes) & " "
        sSQL &= " WHERE "
        sSQL &= " [DriverID] = " & CStr(.ID)
        sSQL &= " AND "
        sSQL &= " [LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
      End With
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Deletes by DriverID alone, removing the driver's rows in every language, unlike the update,
  ''' which is limited to the current language.
  ''' </summary>
  Public Shared Function GetSQL_Delete_TMS_Driver_ML(ByVal typTMS_Driver_ML As LANTAVIA.Entities.cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [TMS_Driver_ML] "
      sSQL &= " WHERE "
      sSQL &= " [DriverID] = " & CStr(typTMS_Driver_ML.ID)
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_TMS_Driver_ML(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [EmployeeNo] "
      sSQL &= ", [Name] "
      sSQL &= ", [Position] "
      sSQL &= ", [Comments] "
      sSQL &= ", [EmployeeNotes] "
      sSQL &= ", [DriverID] "
      sSQL &= ", [LanguageID] "
      sSQL &= " FROM [TMS_Driver_ML] "
      ' sCondition follows FROM directly and must supply its own leading space and WHERE keyword,
      ' as IsExist_TMS_Driver_ML does.
      sSQL &= sCondition
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Writes the driver's text fields for the current language as either an update or an insert. It
  ''' returns True only when ExecSQL succeeds. A failed ExecSQL is reported with the connector's
  ''' stored error.
  ''' </summary>
  Public Shared Function Update_TMS_Driver_ML(ByVal typTMS_Driver_ML As LANTAVIA.Entities.cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim bExecOK As Boolean = False
    Try
      Dim sSQL As String = ""

      ' IsExist returns False both when no row is found and when the check fails. In either case
      ' this branch chooses the insert.
      If IsExist_TMS_Driver_ML(typTMS_Driver_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
        sSQL = GetSQL_Update_TMS_Driver_ML(typTMS_Driver_ML, typConnection)
      Else
        sSQL = GetSQL_Insert_TMS_Driver_ML(typTMS_Driver_ML, typConnection)
      End If

      If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
        bExecOK = True
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return (bExecOK)
  End Function

  ''' <summary>
  ''' Tells whether a TMS_Driver_ML row exists for this driver and language. A query error is
  ''' reported and treated as "not found".
  ''' </summary>
  Public Shared Function IsExist_TMS_Driver_ML(ByVal lTMS_DriverID As Long, ByVal iLanguageID As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""
      Dim ds As DataSet
      Dim result As TrueFalseErrorType

      sSQL = GetSQL_TMS_Driver_ML(" WHERE [DriverID] = " & CStr(lTMS_DriverID) & " AND [LanguageID] = " & CStr(iLanguageID), typConnection)
      ds = typConnection.dbcConnector.GetDataSet(sSQL)

      result = typConnection.dbcConnector.DatasetIsEmpty(ds)
      ' DatasetIsEmpty gives a three-way result, so a failed query can be told apart from an empty
      ' one. Only ErrorTypeNotEmpty yields True.
      Select Case result
        Case TrueFalseErrorType.ErrorTypeReturn
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return (False)
        Case TrueFalseErrorType.ErrorTypeNotEmpty
          Return (True)
        Case TrueFalseErrorType.ErrorTypeEmpty
          Return (False)
      End Select
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    ' Reached after an exception, or when DatasetIsEmpty returns a value none of the cases above
    ' handles.
    Return (False)
  End Function

End Class
