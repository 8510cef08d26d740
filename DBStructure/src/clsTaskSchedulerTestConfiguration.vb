' Maps rows of the SYS_TaskScheduleAutomatedTestConfiguration table to
' TaskSchedulerTestConfiguration objects and builds the SQL text to read, insert, update and
' delete them. Reads go from a GetSYS_ method to
' GetSQL_SYS_TaskScheduleAutomatedTestConfiguration, which builds a SELECT plus a caller-supplied
' clause, then to dbcConnector.GetDataSet, then to a Populate_ method that copies columns into
' properties. Inserts and updates open a transaction on the connector held by typConnection, run
' the generated statement, then commit or roll back. Failures in the table methods are reported
' through chlHandler.Err_Handler instead of being thrown, so callers get a default object, a
' partial list, an empty string or False. A byte-by-byte file comparison helper sits alongside.
Imports System.IO
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin
Imports logsystem.clsExceptionHandler

''' <summary>
''' Binds the class to the table name with IsSync set to False; the SQL builders below repeat the
''' same table name as literal text, so renaming the table means changing both places.
''' </summary>
<cls_Sync.Table("SYS_TaskScheduleAutomatedTestConfiguration", IsSync:=False, SyncType:="lantaviaSync.cls_Sync")>
Public Class TaskSchedulerTestConfiguration
    Inherits clsSync

    ''' <summary>
    ''' Key used by the update, delete and get-by-ID WHERE clauses; the INSERT builder leaves it
    ''' out, so any value set before an insert is not written.
    ''' </summary>
    Public Property ID As Long
    Public Property TestName As String
    Public Property XMLSettingsFileName As String
    Public Property [Database] As String
    Public Property SchedulerInstance As String
    Public Property TaskName As String
    Public Property ClassName As String
    Public Property InputFilePath As String
    Public Property OutputFilePath As String
    Public Property CompareOutputFilePath As String
    ''' <summary>
    ''' Not read or written by any method here, so it stays Nothing on objects built by the
    ''' Populate_ methods.
    ''' </summary>
    Public Property Result As clsTaskResult
    Public Property ClientName As String


End Class

''' <summary>
''' Shared data-access helpers for TaskSchedulerTestConfiguration; every method takes typConnection
''' for both the database connector and the error handler.
''' </summary>
Public Class clsTaskSchedulerTestConfiguration
    ''' <summary>
    ''' Builds one object per row of the first table, with no empty check; if the dataset is
    ''' Nothing, has no table or a row fails to convert, the error is reported and the rows added
    ''' before the failure are returned.
    ''' </summary>
    Public Shared Function Populate_SYS_TaskScheduleAutomatedTestConfigurations(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of TaskSchedulerTestConfiguration)
        Dim collReturn As New List(Of TaskSchedulerTestConfiguration)
        Try
            For Each rowTemp As DataRow In dtsDataset.Tables(0).Rows
                Dim typTemp As New TaskSchedulerTestConfiguration
                ' Relies on implicit conversion of the cell to Long; a DBNull ID throws and ends
                ' the loop at that row.
                typTemp.ID = rowTemp.Item("ID")
                ' ToString turns a DBNull cell into an empty string, so nullable text columns
                ' never leave Nothing in these properties.
                typTemp.TestName = rowTemp.Item("TestName").ToString
                typTemp.XMLSettingsFileName = rowTemp.Item("XMLSettingsFileName").ToString
                typTemp.[Database] = rowTemp.Item("Database").ToString
                typTemp.SchedulerInstance = rowTemp.Item("SchedulerInstance").ToString
                typTemp.TaskName = rowTemp.Item("TaskName").ToString
                typTemp.ClassName = rowTemp.Item("ClassName").ToString
                typTemp.InputFilePath = rowTemp.Item("InputFilePath").ToString
                typTemp.OutputFilePath = rowTemp.Item("OutputFilePath").ToString
                typTemp.CompareOutputFilePath = rowTemp.Item("CompareOutputFilePath").ToString
                typTemp.ClientName = rowTemp.Item("ClientName").ToString
                collReturn.Add(typTemp)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return collReturn
    End Function

    ''' <summary>
    ''' Reads a single row, row iRow of the first table, which defaults to the first row.
    ''' </summary>
    Public Shared Function Populate_SYS_TaskScheduleAutomatedTestConfiguration(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As TaskSchedulerTestConfiguration
        Dim typReturn As New TaskSchedulerTestConfiguration
        Try
            ' DatasetIsEmpty is three-valued: on True nothing is copied and the caller gets a
            ' fresh object with ID 0 and Nothing strings, which looks the same as a failed read.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' An iRow past the last row throws, is caught below, and the still-empty
                    ' object is returned.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typReturn.ID = .Item("ID")
                        typReturn.TestName = .Item("TestName").ToString
                        typReturn.XMLSettingsFileName = .Item("XMLSettingsFileName").ToString
                        typReturn.[Database] = .Item("Database").ToString
                        typReturn.SchedulerInstance = .Item("SchedulerInstance").ToString
                        typReturn.TaskName = .Item("TaskName").ToString
                        typReturn.ClassName = .Item("ClassName").ToString
                        typReturn.InputFilePath = .Item("InputFilePath").ToString
                        typReturn.OutputFilePath = .Item("OutputFilePath").ToString
                        typReturn.CompareOutputFilePath = .Item("CompareOutputFilePath").ToString
                        typReturn.ClientName = .Item("ClientName").ToString
                    End With
                ' The connector keeps its own exception for failed dataset checks, so it is
                ' fetched from there instead of from a Catch.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns True only when both the UPDATE and the commit succeed; any other outcome rolls back
    ''' and reports.
    ''' </summary>
    Public Shared Function UpdateSYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQLQuery As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQLQuery = GetSQL_Update_SYS_TaskScheduleAutomatedTestConfiguration(typSYS_TaskScheduleAutomatedTestConfiguration, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
            ' Commit is attempted only after a successful execute, and its result replaces
            ' blnReturn, so a failed commit also leads to the rollback below.
            If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception from any step, including SQL building or commit, still rolls the open
            ' transaction back before reporting.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Same transaction pattern as the update, but runs the INSERT and clears the connector's
    ''' stored error after reporting it.
    ''' </summary>
    Public Shared Function InsertSYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQLQuery As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQLQuery = GetSQL_Insert_SYS_TaskScheduleAutomatedTestConfiguration(typSYS_TaskScheduleAutomatedTestConfiguration, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
            If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing here means a later GetErrorException call does not pick up this
                ' insert's failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Column list and VALUES list must stay in the same order, ten columns each; ID is omitted
    ''' from both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLQuery As String = ""

        Try
            With typSYS_TaskScheduleAutomatedTestConfiguration
                sSQLQuery = " INSERT INTO [SYS_TaskScheduleAutomatedTestConfiguration] "
                sSQLQuery &= " ( "
                sSQLQuery &= "  [TestName] "
                sSQLQuery &= ", [XMLSettingsFileName] "
                sSQLQuery &= ", [Database] "
                sSQLQuery &= ", [SchedulerInstance] "
                sSQLQuery &= ", [TaskName] "
                sSQLQuery &= ", [ClassName] "
                sSQLQuery &= ", [InputFilePath] "
                sSQLQuery &= ", [OutputFilePath] "
                sSQLQuery &= ", [CompareOutputFilePath] "
                sSQLQuery &= ", [ClientName] "
                sSQLQuery &= " ) "
                sSQLQuery &= " VALUES "
                sSQLQuery &= " ( "
                ' Each property value goes through Str2SQL before being concatenated into the
                ' statement text.
                sSQLQuery &= "  " & typConnection.dbcConnector.Str2SQL(.TestName)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.XMLSettingsFileName)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Database)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.SchedulerInstance)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.TaskName)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ClassName)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.InputFilePath)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.OutputFilePath)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.CompareOutputFilePath)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.ClientName)
                sSQLQuery &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' On error an empty string is returned rather than a half-built statement.
            sSQLQuery = ""
        End Try

        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Writes all ten text columns from the object, so a property left Nothing or blank is written
    ''' too; callers should start from a fully loaded record.
    ''' </summary>
    Public Shared Function GetSQL_Update_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLQuery As String = ""

        Try
            With typSYS_TaskScheduleAutomatedTestConfiguration
                sSQLQuery = " UPDATE [SYS_TaskScheduleAutomatedTestConfiguration] "
                sSQLQuery &= " SET "
                sSQLQuery &= "  [TestName] = " & typConnection.dbcConnector.Str2SQL(.TestName)
                sSQLQuery &= ", [XMLSettingsFileName] = " & typConnection.dbcConnector.Str2SQL(.XMLSettingsFileName)
                sSQLQuery &= ", [Database] = " & typConnection.dbcConnector.Str2SQL(.Database)
                sSQLQuery &= ", [SchedulerInstance] = " & typConnection.dbcConnector.Str2SQL(.SchedulerInstance)
                sSQLQuery &= ", [TaskName] = " & typConnection.dbcConnector.Str2SQL(.TaskName)
                sSQLQuery &= ", [ClassName] = " & typConnection.dbcConnector.Str2SQL(.ClassName)
                sSQLQuery &= ", [InputFilePath] = " & typConnection.dbcConnector.Str2SQL(.InputFilePath)
                sSQLQuery &= ", [OutputFilePath] = " & typConnection.dbcConnector.Str2SQL(.OutputFilePath)
                sSQLQuery &= ", [CompareOutputFilePath] = " & typConnection.dbcConnector.Str2SQL(.CompareOutputFilePath)
                sSQLQuery &= ", [ClientName] = " & typConnection.dbcConnector.Str2SQL(.ClientName)
                sSQLQuery &= " WHERE "
                sSQLQuery &= " [ID] "
                sSQLQuery &= " = "
                ' The Long ID is concatenated as text; for ID 42 the statement ends with " WHERE
                ' [ID]  = 42".
                sSQLQuery &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQLQuery = ""
        End Try

        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Only builds the text; nothing in this class executes it. For ID 7 the result is " DELETE
    ''' [SYS_TaskScheduleAutomatedTestConfiguration]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQLQuery As String = ""

        Try
            sSQLQuery = " DELETE [SYS_TaskScheduleAutomatedTestConfiguration] "
            sSQLQuery &= " WHERE "
            sSQLQuery &= " [ID] = " & typSYS_TaskScheduleAutomatedTestConfiguration.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQLQuery = ""
        End Try

        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Column order matches what the Populate_ methods read by name; an empty sCondition selects
    ''' every row.
    ''' </summary>
    Public Shared Function GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLQuery As String = ""

        Try
            sSQLQuery = " SELECT "
            sSQLQuery &= "  [ID] "
            sSQLQuery &= ", [TestName] "
            sSQLQuery &= ", [XMLSettingsFileName] "
            sSQLQuery &= ", [Database] "
            sSQLQuery &= ", [SchedulerInstance] "
            sSQLQuery &= ", [TaskName] "
            sSQLQuery &= ", [ClassName] "
            sSQLQuery &= ", [InputFilePath] "
            sSQLQuery &= ", [OutputFilePath] "
            sSQLQuery &= ", [CompareOutputFilePath] "
            sSQLQuery &= ", [ClientName] "
            sSQLQuery &= " FROM [SYS_TaskScheduleAutomatedTestConfiguration] "
            ' Appended verbatim right after the FROM clause, so the caller's text must supply its
            ' own WHERE or ORDER BY keyword, as in " WHERE [ID] = 5".
            sSQLQuery &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQLQuery = ""
        End Try

        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Get-by-key overload: wraps the ID into a WHERE clause and delegates to the String overload.
    ''' </summary>
    Public Shared Function GetSYS_TaskScheduleAutomatedTestConfiguration(ByVal lSYS_TaskScheduleAutomatedTestConfigurationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As TaskSchedulerTestConfiguration
        Dim typReturn As New TaskSchedulerTestConfiguration

        Try

            ' The concatenation produces a String, so this calls the String overload rather than
            ' recursing into this one.
            typReturn = GetSYS_TaskScheduleAutomatedTestConfiguration(" WHERE [ID] = " & lSYS_TaskScheduleAutomatedTestConfigurationID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns every row matching sSearchClause; on error the list is whatever had been filled,
    ''' possibly empty.
    ''' </summary>
    Public Shared Function GetSYS_TaskScheduleAutomatedTestConfigurations(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of TaskSchedulerTestConfiguration)
        Dim collReturn As New List(Of TaskSchedulerTestConfiguration)

        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(typConnection, sSearchClause)
            collReturn = Populate_SYS_TaskScheduleAutomatedTestConfigurations(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return collReturn
    End Function

    ''' <summary>
    ''' Returns one record; when several rows match, only the first is used because Populate_ reads
    ''' row 0.
    ''' </summary>
    Public Shared Function GetSYS_TaskScheduleAutomatedTestConfiguration(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As TaskSchedulerTestConfiguration
        Dim typReturn As New TaskSchedulerTestConfiguration

        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(typConnection, sSearchClause)
            ' GetDataSet's result goes straight to Populate_, whose DatasetIsEmpty check handles
            ' both empty and failed reads.
            typReturn = Populate_SYS_TaskScheduleAutomatedTestConfiguration(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Checks whether another row already uses sCode as TestName. When editing record 12 named
    ''' Nightly, pass 12 as lExceptID so the record does not count against itself; the default 0
    ''' excludes only a row whose ID is 0.
    ''' </summary>
    Public Shared Function IsExist_SYS_TaskScheduleAutomatedTestConfiguration(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        ' Assigning the function name sets the value returned at the end if an exception skips the
        ' Select below.
        IsExist_SYS_TaskScheduleAutomatedTestConfiguration = False
        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(typConnection, " WHERE [TestName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' A non-empty result means a matching TestName exists, so False from
                ' DatasetIsEmpty maps to True here.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return IsExist_SYS_TaskScheduleAutomatedTestConfiguration
    End Function

    ''' <summary>
    ''' Returns True when both paths are the same string or the files hold identical bytes; a
    ''' missing file or any I/O error gives False.
    ''' </summary>
    Public Shared Function FileCompare(ByVal file1 As String, ByVal file2 As String) As Boolean
        Dim fs1 As FileStream = Nothing, fs2 As FileStream = Nothing
        Try
            ' An exact string comparison of the paths; two different spellings of one file still
            ' go through the byte comparison.
            If file1 = file2 Then
                Return True
            End If
            fs1 = New FileStream(file1, FileMode.Open, FileAccess.Read)
            fs2 = New FileStream(file2, FileMode.Open, FileAccess.Read)

            ' Files of different length cannot match, so the byte loop is skipped.
            If fs1.Length <> fs2.Length Then
                fs1.Close()
                fs2.Close()
                Return False
            End If

            Dim file1byte, file2byte As Integer

            ' Stops at the first differing byte or at end of file1; with equal lengths both
            ' streams reach -1 together.
            Do
                file1byte = fs1.ReadByte()
                file2byte = fs2.ReadByte()
            Loop Until (file1byte <> file2byte) Or (file1byte = -1)

            fs1.Close()
            fs2.Close()

            ' Bytes 65 and 66 give -1 and False; both streams at end give -1 minus -1, which is 0
            ' and True.
            Return ((file1byte - file2byte) = 0)
        Catch
            Return False
        Finally
            ' Streams may already be closed above; a second Close on a FileStream has no effect,
            ' so this only matters when an exception skipped the earlier closes.
            If fs1 IsNot Nothing Then fs1.Close()
            If fs2 IsNot Nothing Then fs2.Close()
        End Try
    End Function
End Class
