' Reads, writes and builds SQL for rows of the SyncConfigProcess table, each linking a sync
' configuration to a host, a run mode, a sequence number and a method name. Reads run from
' GetSyncConfigProcess or GetSyncConfigProcessList into GetSQL_SyncConfigProcess, which builds a
' SELECT joined twice to Param; the connector's DataSet then goes to
' Populate_SyncConfigProcessList, which maps rows to cls_SyncConfigProcess objects. The overload
' taking a cls_SyncConfig also creates each process's method class by reflection. Inserts and
' updates run one generated statement inside a transaction on the connector passed in. Each method
' catches its own exceptions and reports them through the connection's handler instead of
' throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds only Shared functions, so it is never instantiated; the connector and error handler arrive
''' with each call through the IConnectionVars argument.
''' </summary>
Public Class clsSyncConfigProcess

       '*******************************************************************************************************************************************************************

       Public Shared Function GetSyncConfigProcess(syncConfig As cls_SyncConfig, typConnection As IConnectionVars) As List(Of cls_SyncConfigProcess)

           Dim lstSyncConfigProcess As New List(Of cls_SyncConfigProcess)
           Try

               ' The condition is appended after the joins, so a config ID of 7 yields "... ON
               ' S.RunModeId = R.ID WHERE SyncConfigId = 7".
               lstSyncConfigProcess = GetSyncConfigProcessList("WHERE SyncConfigId = " & syncConfig.ID, typConnection)

               ' Load the method attached to each process
               For Each typSyncConfigProcess In lstSyncConfigProcess
                   ' Activator.CreateInstance loads the named assembly and builds the named type
                   ' through its public parameterless constructor; it throws rather than returning
                   ' Nothing when the assembly or type cannot be found, which sends control to the
                   ' Catch.
                   Dim objHandle As System.Runtime.Remoting.ObjectHandle = Activator.CreateInstance(typSyncConfigProcess.MethodAssemblyName, typSyncConfigProcess.MethodClassName)
                   If objHandle IsNot Nothing Then
                       ' Unwrap yields the live instance, and its runtime type is stored too so
                       ' callers can look up members on it by reflection.
                       typSyncConfigProcess.MethodObject = objHandle.Unwrap
                       typSyncConfigProcess.MethodType = objHandle.Unwrap.GetType
                   End If
               Next

           Catch ex As Exception
               ' The list was assigned before the loop, so it is still returned after a failure:
               ' processes before the failing one carry a MethodObject and the rest do not.
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return lstSyncConfigProcess

       End Function

       '*******************************************************************************************************************************************************************

       Public Shared Function Populate_SyncConfigProcessList(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of cls_SyncConfigProcess)

           Dim lstSyncConfigProcess As New List(Of cls_SyncConfigProcess)
           Try

               ' DatasetIsEmpty returns three states: Error_ reports the connector's stored
               ' exception, True_ skips mapping and yields an empty list, and False_ maps the
               ' rows.
               Dim eDatasetIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
               If eDatasetIsEmpty = TrueFalseErrorType.Error_ Then
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               Else
                   If eDatasetIsEmpty = TrueFalseErrorType.False_ Then

                       ' Only the first table of the DataSet is read, which is the one table
                       ' produced by the single SELECT from GetSQL_SyncConfigProcess.
                       For Each drwSyncConfigProcess As DataRow In dtsDataset.Tables(0).Rows
                           Dim typSyncConfigProcess As New cls_SyncConfigProcess
                           typSyncConfigProcess.ID = drwSyncConfigProcess.Item("ID")
                           typSyncConfigProcess.SyncConfigId = drwSyncConfigProcess.Item("SyncConfigId")
                           typSyncConfigProcess.HostId = drwSyncConfigProcess.Item("HostId")
                           ' Host and RunMode come from LEFT JOINs, so they arrive as DBNull when
                           ' no Param row matches; only the two description columns below are
                           ' guarded against DBNull.
                           typSyncConfigProcess.Host = drwSyncConfigProcess.Item("Host")
                           typSyncConfigProcess.HostDescription = If(IsDBNull(drwSyncConfigProcess.Item("HostDescription")), "", drwSyncConfigProcess.Item("HostDescription"))
                           typSyncConfigProcess.RunModeId = drwSyncConfigProcess.Item("RunModeId")
                           typSyncConfigProcess.RunMode = drwSyncConfigProcess.Item("RunMode")
                           typSyncConfigProcess.RunModeDescription = If(IsDBNull(drwSyncConfigProcess.Item("RunModeDescription")), "", drwSyncConfigProcess.Item("RunModeDescription"))
                           typSyncConfigProcess.SequenceNo = drwSyncConfigProcess.Item("SequenceNo")
                           ' ToString turns a DBNull MethodName into an empty string, which the
                           ' insert and update builders later refuse.
                           typSyncConfigProcess.FullMethodName = drwSyncConfigProcess.Item("MethodName").ToString
                           ' When LastUpdated is null the property keeps its default value instead
                           ' of raising a cast error.
                           If Not IsDBNull(drwSyncConfigProcess.Item("LastUpdated")) Then typSyncConfigProcess.LastUpdated = drwSyncConfigProcess.Item("LastUpdated")
                           typSyncConfigProcess.GUID = drwSyncConfigProcess.Item("GUID")

                           lstSyncConfigProcess.Add(typSyncConfigProcess)

                           drwSyncConfigProcess = Nothing
                       Next

                   End If
               End If

           Catch ex As Exception
               ' Rows mapped before a failing row stay in the list, so the caller gets a partial
               ' list rather than an empty one.
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return lstSyncConfigProcess

       End Function

       '***************************************************************************************************************************************************

       Public Shared Function UpdateSyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess, typConnection As IConnectionVars) As Boolean

           Dim bUpdated As Boolean = False
           Try

               ' The statement, the commit and any rollback all go through the same connector, so
               ' the transaction begun here is the one committed or rolled back below.
               typConnection.dbcConnector.BeginTransaction()

               Dim sSQL As String = GetSQL_Update_SyncConfigProcess(typSyncConfigProcess, typConnection)

               bUpdated = typConnection.dbcConnector.ExecTransaction(sSQL)
               ' The commit runs only when execution succeeded, and its result replaces the flag,
               ' so True is returned only when both steps succeed.
               If bUpdated Then bUpdated = typConnection.dbcConnector.CommitTransaction()
               If Not bUpdated Then
                   ' Any false result, from execution or from commit, rolls back and reports the
                   ' connector's stored exception.
                   typConnection.dbcConnector.RollbackTransaction()
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               End If

           Catch ex As Exception
               ' An exception from any step, including BeginTransaction, also rolls back before
               ' reporting.
               typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return bUpdated

       End Function

       '**************************************************************************************************************************************************

       Public Shared Function InsertSyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess, typConnection As IConnectionVars) As Boolean

           Dim bInserted As Boolean = False
           Try

               typConnection.dbcConnector.BeginTransaction()

               Dim sSQL As String = GetSQL_Insert_SyncConfigProcess(typSyncConfigProcess, typConnection)

               ' Same begin, execute, commit sequence as UpdateSyncConfigProcess, returning True
               ' only when both execution and commit succeed.
               bInserted = typConnection.dbcConnector.ExecTransaction(sSQL)
               If bInserted Then bInserted = typConnection.dbcConnector.CommitTransaction()
               If Not bInserted Then
                   typConnection.dbcConnector.RollbackTransaction()
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                   ' The connector's stored exception is cleared after reporting, so a later
                   ' failure reports its own error and not this one.
                   typConnection.dbcConnector.ClearErrorException()
               End If

           Catch ex As Exception
               typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return bInserted

       End Function

       '**************************************************************************************************************************************************

       Public Shared Function GetSQL_Insert_SyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess, typConnection As IConnectionVars) As String

           Dim sSQL As String = ""
           Try

               With typSyncConfigProcess
                   ' An empty method name is reported and the empty string returned, so no INSERT
                   ' text reaches the caller.
                   If .FullMethodName = "" Then
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[MethodName] cannot be empty.", MsgBoxStyle.Critical)
                       Return sSQL
                   End If
                   sSQL = " INSERT INTO [SyncConfigProcess] "
                   sSQL &= " ( "
                   sSQL &= "  [SyncConfigId] "
                   sSQL &= ", [HostId] "
                   sSQL &= ", [RunModeId] "
                   sSQL &= ", [SequenceNo] "
                   sSQL &= ", [MethodName] "
                   sSQL &= ", [LastUpdated] "
                   sSQL &= " ) "
                   sSQL &= " VALUES "
                   sSQL &= " ( "
                   ' Numeric fields are concatenated as they are, while the method name goes
                   ' through Str2SQL; ID and GUID are left out, so the database must supply them.
                   sSQL &= "  " & .SyncConfigId
                   sSQL &= ", " & .HostId
                   sSQL &= ", " & .RunModeId
                   sSQL &= ", " & .SequenceNo
                   sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FullMethodName)
                   ' getdate() stamps the row with the database server's clock rather than the
                   ' client's.
                   sSQL &= ", getdate() "
                   sSQL &= " ) "
               End With

           Catch ex As Exception
               ' On an exception the caller receives a call to the LogCriticalError procedure
               ' naming this method, so executing the result runs that procedure instead of the
               ' INSERT.
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL

       End Function

       '**************************************************************************************************************************************************

       Public Shared Function GetSQL_Update_SyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess, typConnection As IConnectionVars) As String

           Dim sSQL As String = ""
           Try

               With typSyncConfigProcess
                   ' Applies the same empty method name rule as the insert builder and returns an
                   ' empty string.
                   If .FullMethodName = "" Then
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[MethodName] cannot be empty.", MsgBoxStyle.Critical)
                       Return sSQL
                   End If
                   sSQL = " UPDATE [SyncConfigProcess] "
                   sSQL &= " SET "
                   ' Every editable column is rewritten, so fields left unchanged on the object
                   ' are written back with their current values.
                   sSQL &= "  [SyncConfigId] = " & .SyncConfigId
                   sSQL &= ", [HostId] = " & .HostId
                   sSQL &= ", [RunModeId] = " & .RunModeId
                   sSQL &= ", [SequenceNo] = " & .SequenceNo
                   sSQL &= ", [MethodName] = " & typConnection.dbcConnector.Str2SQL(.FullMethodName)
                   sSQL &= ", [LastUpdated] = getdate() "
                   sSQL &= " WHERE "
                   sSQL &= " [ID] "
                   sSQL &= " = "
                   ' The WHERE clause uses the object's ID, so an object never loaded from the
                   ' database updates whichever row matches that ID value, if any.
                   sSQL &= .ID
               End With

           Catch ex As Exception
               ' As in the other builders, failure returns a LogCriticalError call in place of the
               ' statement.
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return sSQL

       End Function

       '**************************************************************************************************************************************************

       Public Shared Function GetSQL_Delete_SyncConfigProcess(typSyncConfigProcess As cls_SyncConfigProcess, typConnection As IConnectionVars) As String

           Dim sSQL As String = ""
           Try

               sSQL = " DELETE [SyncConfigProcess] "
               sSQL &= " WHERE "
               ' Deletes exactly the row whose ID matches; this builder only returns text and does
               ' not execute it.
               sSQL &= " [ID] = " & typSyncConfigProcess.ID

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return sSQL

       End Function


       '*******************************************************************************************************************************************************

       Public Shared Function GetSQL_SyncConfigProcess(typConnection As IConnectionVars, Optional sCondition As String = "") As String
           Dim sSQL As String = ""

           Try
               sSQL = " SELECT "
               sSQL &= "  S.ID "
               sSQL &= ", S.SyncConfigId "
               sSQL &= ", S.HostId "
               ' Host and RunMode are the NumField1 values of two separate Param rows, which is
               ' why Param is joined twice under the aliases H and R.
               sSQL &= ", H.NumField1 AS Host "
               sSQL &= ", H.Description AS HostDescription "
               sSQL &= ", S.RunModeId "
               sSQL &= ", R.NumField1 AS RunMode "
               sSQL &= ", R.Description AS RunModeDescription "
               sSQL &= ", S.SequenceNo "
               sSQL &= ", S.MethodName "
               sSQL &= ", S.LastUpdated "
               sSQL &= ", S.GUID "
               sSQL &= " FROM SyncConfigProcess AS S "
               ' LEFT JOINs keep process rows whose HostId or RunModeId have no matching Param
               ' row, returning NULL for those columns.
               sSQL &= " LEFT JOIN Param AS H "
               sSQL &= " ON S.HostId = H.ID "
               sSQL &= " LEFT JOIN Param AS R "
               sSQL &= " ON S.RunModeId = R.ID "
               ' The condition is appended without a separating space, so it must begin with a
               ' space or a keyword such as WHERE; an empty condition returns every row.
               sSQL &= sCondition
           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return sSQL

       End Function

       ' *******************************************************************************************************************************************************

       Public Shared Function GetSyncConfigProcess(lSyncConfigProcessID As Long, typConnection As IConnectionVars) As cls_SyncConfigProcess
           Dim typSyncConfigProcess As New cls_SyncConfigProcess

           Try
               ' ID is qualified with the S alias because the query also reads the ID columns of
               ' both Param aliases; an ID of 42 gives " WHERE S.[ID] = 42".
               typSyncConfigProcess = GetSyncConfigProcess(" WHERE S.[ID] = " & lSyncConfigProcessID, typConnection)

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return typSyncConfigProcess

       End Function

       ' *******************************************************************************************************************************************************

       Public Shared Function GetSyncConfigProcess(sSearchClause As String, typConnection As IConnectionVars) As cls_SyncConfigProcess

           ' Left unassigned so that, if an exception occurs before either branch runs, the
           ' function returns Nothing instead of an empty object.
           Dim typSyncConfigProcess As cls_SyncConfigProcess
           Dim lstSyncConfigProcesss As New List(Of cls_SyncConfigProcess)

           Try
               Dim sSQL As String = GetSQL_SyncConfigProcess(typConnection, sSearchClause)
               lstSyncConfigProcesss = Populate_SyncConfigProcessList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

               ' When several rows match, only the first in the order returned is kept; when none
               ' match, a new empty object is returned.
               If lstSyncConfigProcesss.Count > 0 Then
                   typSyncConfigProcess = lstSyncConfigProcesss(0)
               Else
                   typSyncConfigProcess = New cls_SyncConfigProcess
               End If
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return typSyncConfigProcess

       End Function

       '******************************************************************************************************************************************************** 

       Public Shared Function GetSyncConfigProcessList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_SyncConfigProcess)
           Dim lstSyncConfigProcess As New List(Of cls_SyncConfigProcess)

           Try
               ' Builds the SELECT from the caller's clause and maps every returned row; on an
               ' exception the empty list created above is returned.
               Dim sSQL As String = GetSQL_SyncConfigProcess(typConnection, sSearchClause)
               lstSyncConfigProcess = Populate_SyncConfigProcessList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try
           Return lstSyncConfigProcess

       End Function

   End Class
