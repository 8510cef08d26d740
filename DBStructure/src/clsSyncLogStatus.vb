' Reads and writes rows of the SyncLogStatus table as cls_SyncLogStatus objects by building SQL
' text and running it through the connection's dbcConnector. Reads build a SELECT with
' GetSQL_SyncLogStatus from a caller-supplied clause, fetch a DataSet with GetDataSet, and turn
' its rows into objects with Populate_SyncLogStatusList. Writes build an INSERT or UPDATE with a
' GetSQL_ method and pass it to ExecSQL. Every method catches its exceptions and hands them to the
' connection's chlHandler, then returns a default value. After a failed ExecSQL, the connector's
' stored error is reported and then cleared.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' All members are Shared and the class holds no fields, so each call depends only on its arguments
''' and the state of the connection passed in.
''' </summary>
Public Class clsSyncLogStatus


    ''' <summary>
    ''' The result starts as an empty list. An empty DataSet, an Err result or an exception
    ''' therefore still returns a list, though rows added before an exception remain in it.
    ''' </summary>
    Public Shared Function Populate_SyncLogStatusList(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of cls_SyncLogStatus)
        Populate_SyncLogStatusList = New List(Of cls_SyncLogStatus)
        Try
            ' DatasetIsEmpty gives three outcomes. False means rows exist. True has no branch, so
            ' an empty result leaves the list empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    ' The Err case reports the exception stored on the connector rather than a
                    ' caught one, and no rows are read.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first table is read, and its column names must match the SELECT
                    ' list built by GetSQL_SyncLogStatus.
                    For Each drwDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typSyncLogStatus As New cls_SyncLogStatus
                        With typSyncLogStatus
                            .ID = drwDataRow("ID")
                            .ClassName = drwDataRow("ClassName").ToString
                            ' Each date column is turned into text and then parsed with CDate
                            ' under the current culture. A DBNull becomes an empty string, which
                            ' CDate rejects, so the Catch block runs and the list keeps only the
                            ' rows converted before it.
                            .SyncRequestDateTime = CDate(drwDataRow("SyncRequestDateTime").ToString)
                            .LastGetSyncDateTime = CDate(drwDataRow("LastGetSyncDateTime").ToString)
                            ' Unlike the date and text columns, the ID, GUID and numeric fields
                            ' are assigned straight from the Object value and rely on implicit
                            ' conversion to the property type.
                            .LastGetSyncGUID = drwDataRow("LastGetSyncGUID")
                            .WarehouseID = drwDataRow("WarehouseID")
                            .SyncStatus = drwDataRow("SyncStatus")
                            .LastPostSyncDateTime = CDate(drwDataRow("LastPostSyncDateTime").ToString)
                            .LastPostSyncGUID = drwDataRow("LastPostSyncGUID")
                            .SyncConfigID = drwDataRow("SyncConfigID")
                        End With
                        Populate_SyncLogStatusList.Add(typSyncLogStatus)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Boolean from ExecSQL for the UPDATE built by GetSQL_Update_SyncLogStatus. It
    ''' returns False if an exception occurs before or during the call.
    ''' </summary>
    Public Shared Function UpdateSyncLogStatus(typSyncLogStatus As cls_SyncLogStatus, typConnection As IConnectionVars) As Boolean
        UpdateSyncLogStatus = False
        Try
            Dim sSQL As String
            sSQL = GetSQL_Update_SyncLogStatus(typSyncLogStatus, typConnection)
            UpdateSyncLogStatus = typConnection.dbcConnector.ExecSQL(sSQL)
            ' The connector keeps the error from the failed statement. It is reported and then
            ' cleared so a later failure check does not pick up this stale exception.
            If Not UpdateSyncLogStatus Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as UpdateSyncLogStatus but with the INSERT text. The object's ID is not part of
    ''' the statement, so its value has no effect here.
    ''' </summary>
    Public Shared Function InsertSyncLogStatus(typSyncLogStatus As cls_SyncLogStatus, typConnection As IConnectionVars) As Boolean
        InsertSyncLogStatus = False
        Try
            Dim sSQL As String
            sSQL = GetSQL_Insert_SyncLogStatus(typSyncLogStatus, typConnection)
            InsertSyncLogStatus = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertSyncLogStatus Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Values are appended in the same order as the column list. Text, dates and GUIDs are quoted
    ''' through Str2SQL, while the three numeric fields are concatenated bare.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SyncLogStatus(typSyncLogStatus As cls_SyncLogStatus, typConnection As IConnectionVars) As String
        GetSQL_Insert_SyncLogStatus = ""
        Try
            With typSyncLogStatus
                GetSQL_Insert_SyncLogStatus = " INSERT INTO [SyncLogStatus] "
                GetSQL_Insert_SyncLogStatus += " ( "
                GetSQL_Insert_SyncLogStatus += "  [ClassName] "
                GetSQL_Insert_SyncLogStatus += ", [SyncRequestDateTime] "
                GetSQL_Insert_SyncLogStatus += ", [LastGetSyncDateTime] "
                GetSQL_Insert_SyncLogStatus += ", [LastGetSyncGUID] "
                GetSQL_Insert_SyncLogStatus += ", [WarehouseID] "
                GetSQL_Insert_SyncLogStatus += ", [SyncStatus] "
                GetSQL_Insert_SyncLogStatus += ", [LastPostSyncDateTime] "
                GetSQL_Insert_SyncLogStatus += ", [LastPostSyncGUID] "
                GetSQL_Insert_SyncLogStatus += ", [SyncConfigID] "
                GetSQL_Insert_SyncLogStatus += " ) "
                GetSQL_Insert_SyncLogStatus += " VALUES "
                GetSQL_Insert_SyncLogStatus += " ( "
                GetSQL_Insert_SyncLogStatus += "  " & typConnection.dbcConnector.Str2SQL(.ClassName)
                ' The text uses the invariant culture. MMM is the abbreviated month name, hh is a
                ' 12-hour clock with tt giving AM/PM, and zzz is the UTC offset. For example,
                ' 14:07:09 at +01:00 is written as 02:07:09 PM +01:00.
                GetSQL_Insert_SyncLogStatus += ", " & typConnection.dbcConnector.Str2SQL(.SyncRequestDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Insert_SyncLogStatus += ", " & typConnection.dbcConnector.Str2SQL(.LastGetSyncDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture))
                ' The GUID is written in its default string form and quoted like text.
                GetSQL_Insert_SyncLogStatus += ", " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString)
                ' Numeric values are added with &, which uses their string form; for example, a
                ' WarehouseID of 7 adds ", 7".
                GetSQL_Insert_SyncLogStatus += ", " & .WarehouseID
                GetSQL_Insert_SyncLogStatus += ", " & .SyncStatus
                GetSQL_Insert_SyncLogStatus += ", " & typConnection.dbcConnector.Str2SQL(.LastPostSyncDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Insert_SyncLogStatus += ", " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString)
                GetSQL_Insert_SyncLogStatus += ", " & .SyncConfigID
                GetSQL_Insert_SyncLogStatus += " ) "
            End With
        Catch ex As Exception
            ' On an exception, a call to LogCriticalError carrying the method name is returned
            ' instead of a partial statement. A caller that passes the result to ExecSQL runs that
            ' call.
            GetSQL_Insert_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets every column except ID and matches rows by ClassName instead of ID, so all rows sharing
    ''' that class name receive the same values.
    ''' </summary>
    Public Shared Function GetSQL_Update_SyncLogStatus(typSyncLogStatus As cls_SyncLogStatus, typConnection As IConnectionVars) As String
        GetSQL_Update_SyncLogStatus = ""
        Try
            With typSyncLogStatus
                GetSQL_Update_SyncLogStatus = " UPDATE [SyncLogStatus] "
                GetSQL_Update_SyncLogStatus += " SET "
                GetSQL_Update_SyncLogStatus += "  [ClassName] = " & typConnection.dbcConnector.Str2SQL(.ClassName)
                GetSQL_Update_SyncLogStatus += ", [SyncRequestDateTime] = " & typConnection.dbcConnector.Str2SQL(.SyncRequestDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Update_SyncLogStatus += ", [LastGetSyncDateTime] = " & typConnection.dbcConnector.Str2SQL(.LastGetSyncDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Update_SyncLogStatus += ", [LastGetSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString)
                GetSQL_Update_SyncLogStatus += ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_SyncLogStatus += ", [SyncStatus] = " & .SyncStatus
                GetSQL_Update_SyncLogStatus += ", [LastPostSyncDateTime] = " & typConnection.dbcConnector.Str2SQL(.LastPostSyncDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture))
                GetSQL_Update_SyncLogStatus += ", [LastPostSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString)
                GetSQL_Update_SyncLogStatus += ", [SyncConfigID] = " & .SyncConfigID
                GetSQL_Update_SyncLogStatus += " WHERE "
                ' The WHERE clause reads the same ClassName that the SET clause writes. The
                ' statement can therefore only change rows that already have that name; it cannot
                ' rename a row.
                GetSQL_Update_SyncLogStatus += " [ClassName] = " & typConnection.dbcConnector.Str2SQL(typSyncLogStatus.ClassName)
            End With
        Catch ex As Exception
            GetSQL_Update_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the ID is read from the object. For example, ID 42 gives " DELETE [SyncLogStatus]
    ''' WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SyncLogStatus(typSyncLogStatus As cls_SyncLogStatus, typConnection As IConnectionVars) As String
        GetSQL_Delete_SyncLogStatus = ""
        Try
            GetSQL_Delete_SyncLogStatus = " DELETE [SyncLogStatus] "
            GetSQL_Delete_SyncLogStatus += " WHERE "
            GetSQL_Delete_SyncLogStatus += " [ID] = " & typSyncLogStatus.ID
        Catch ex As Exception
            GetSQL_Delete_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column order here is the set that Populate_SyncLogStatusList reads by name.
    ''' </summary>
    Public Shared Function GetSQL_SyncLogStatus(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_SyncLogStatus = ""
        Try
            GetSQL_SyncLogStatus = " SELECT "
            GetSQL_SyncLogStatus += "  [ID] "
            GetSQL_SyncLogStatus += ", [ClassName] "
            GetSQL_SyncLogStatus += ", [SyncRequestDateTime] "
            GetSQL_SyncLogStatus += ", [LastGetSyncDateTime] "
            GetSQL_SyncLogStatus += ", [LastGetSyncGUID] "
            GetSQL_SyncLogStatus += ", [WarehouseID] "
            GetSQL_SyncLogStatus += ", [SyncStatus] "
            GetSQL_SyncLogStatus += ", [LastPostSyncDateTime] "
            GetSQL_SyncLogStatus += ", [LastPostSyncGUID] "
            GetSQL_SyncLogStatus += ", [SyncConfigID] "
            GetSQL_SyncLogStatus += " FROM [SyncLogStatus] "
            ' sCondition is appended verbatim after the FROM clause, so it must supply its own
            ' leading keyword, such as " WHERE ...". The empty default selects every row.
            GetSQL_SyncLogStatus += sCondition
        Catch ex As Exception
            GetSQL_SyncLogStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. For example, 5 becomes
    ''' " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSyncLogStatus(lSyncLogStatusID As Long, typConnection As IConnectionVars) As cls_SyncLogStatus
        GetSyncLogStatus = New cls_SyncLogStatus
        Try
            GetSyncLogStatus = GetSyncLogStatus(" WHERE [ID] = " & lSyncLogStatusID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the search clause through the shared SELECT and keeps only the first row returned. Any
    ''' further rows are discarded.
    ''' </summary>
    Public Shared Function GetSyncLogStatus(sSearchClause As String, typConnection As IConnectionVars) As cls_SyncLogStatus
        Dim lSyncLogStatusList As New List(Of cls_SyncLogStatus)
        Try
            Dim sSQLClause As String
            sSQLClause = GetSQL_SyncLogStatus(typConnection, sSearchClause)
            lSyncLogStatusList = Populate_SyncLogStatusList(typConnection.dbcConnector.GetDataSet(sSQLClause), typConnection)
            ' With no matching rows, a fresh cls_SyncLogStatus is returned rather than Nothing, so
            ' callers check its fields rather than test for Nothing.
            If lSyncLogStatusList.Count > 0 Then
                GetSyncLogStatus = lSyncLogStatusList.Item(0)
                Exit Function
            Else
                GetSyncLogStatus = New cls_SyncLogStatus
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row in the order the query yields them. The result is an empty list
    ''' when nothing matches or a step fails.
    ''' </summary>
    Public Shared Function GetSyncLogStatusList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_SyncLogStatus)
        GetSyncLogStatusList = New List(Of cls_SyncLogStatus)
        Try
            Dim sSQLClause As String
            sSQLClause = GetSQL_SyncLogStatus(typConnection, sSearchClause)
            GetSyncLogStatusList = Populate_SyncLogStatusList(typConnection.dbcConnector.GetDataSet(sSQLClause), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether some row other than lExceptID already uses the ClassName sCode. When editing
    ''' row 12 named "X", pass 12; the call is True only if a different row is also named "X". With
    ''' the default 0, any row whose ID is not 0 counts.
    ''' </summary>
    Public Shared Function IsExist_SyncLogStatus(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        IsExist_SyncLogStatus = False
        Try
            Dim sSQL As String
            Dim dtsDataset As DataSet
            sSQL = GetSQL_SyncLogStatus(typConnection, " WHERE [ClassName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A non-empty result (False) means a match exists and returns True. An empty result or
            ' an error returns False, and the error case is reported first.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
