' Maps rows of the SalesOrderTemplateScheduleDays table to cls_SalesOrderTemplateScheduleDays
' objects and back, building every SELECT, INSERT, UPDATE and DELETE statement by string
' concatenation and running them through the connection's dbcConnector. Reads go through
' GetSQL_SalesOrderTemplateScheduleDays, then GetDataSet, then
' Populate_SalesOrderTemplateScheduleDaysList, and the single-record lookups take the first object
' of that list. Writes go through SaveSalesOrderTemplateScheduleDays, which reads the stored row
' with the same ID and then picks insert or update. Insert and update each run their generated
' statement with ExecTransaction. Most errors are reported through chlHandler.Err_Handler and come
' back as False, an empty list or Nothing rather than being thrown.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports System.Reflection
Imports LANTAVIA.Connector
Imports LANTAVIA.Enums

Public Class clsSalesOrderTemplateScheduleDays

#Region "Public Function"

    ''' <summary>
    ''' Gives an empty list when the dataset has no rows or the emptiness check reports an error,
    ''' and one object per row of the first table otherwise. If a row fails to convert, the
    ''' exception is reported and the rows read before it are still returned, so the list can be
    ''' partial.
    ''' </summary>
    Public Shared Function Populate_SalesOrderTemplateScheduleDaysList(
            ByVal dtsDataset As DataSet,
            ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderTemplateScheduleDays)

        Dim lstSalesOrderTemplateScheduleDays As New List(Of cls_SalesOrderTemplateScheduleDays)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.TrueValue
                    Exit Try
                Case TrueFalseErrorType.FalseValue
                    Dim typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        typSalesOrderTemplateScheduleDays = New cls_SalesOrderTemplateScheduleDays
                        With typSalesOrderTemplateScheduleDays
                            ' Each column goes straight from the DataRow into the property through
                            ' implicit conversion, so a NULL in any of these three columns raises
                            ' an exception that is caught below.
                            .ID = drwRow("ID")
                            .SalesOrderTemplateScheduleID = drwRow("SalesOrderTemplateScheduleID")
                            .DayOfWeekEnum = drwRow("DayOfWeekEnum")
                        End With
                        lstSalesOrderTemplateScheduleDays.Add(typSalesOrderTemplateScheduleDays)
                    Next
                Case TrueFalseErrorType.ErrorValue
                    ' No .NET exception was raised on this path, so the connector's own stored
                    ' exception is what gets reported.
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSalesOrderTemplateScheduleDays

    End Function

    ''' <summary>
    ''' The function name is the result variable, preset to False, so it becomes True only when
    ''' ExecTransaction reports success and stays False after any exception.
    ''' </summary>
    Public Shared Function UpdateSalesOrderTemplateScheduleDays(
             ByVal typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays,
             ByVal typConnection As IConnectionVars) As Boolean

        UpdateSalesOrderTemplateScheduleDays = False

        Try

            ' If building the statement failed, the text returned is the EXEC LogCriticalError
            ' call, and that is what ExecTransaction then runs.
            Dim sSQL As String = GetSQL_Update_SalesOrderTemplateScheduleDays(typSalesOrderTemplateScheduleDays, typConnection)
            UpdateSalesOrderTemplateScheduleDays = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            ' The rollback comes before the error is reported, and the result stays False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the update: preset False, build the INSERT, run it with ExecTransaction, and
    ''' roll back and report on an exception.
    ''' </summary>
    Public Shared Function InsertSalesOrderTemplateScheduleDays(
            ByVal typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays,
            ByVal typConnection As IConnectionVars) As Boolean

        InsertSalesOrderTemplateScheduleDays = False

        Try

            Dim sSQL As String = GetSQL_Insert_SalesOrderTemplateScheduleDays(typSalesOrderTemplateScheduleDays, typConnection)
            InsertSalesOrderTemplateScheduleDays = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Chooses insert or update by reading the stored row with the same ID. A lookup error returns
    ''' Nothing, and this method then returns False without writing anything.
    ''' </summary>
    Public Shared Function SaveSalesOrderTemplateScheduleDays(
              ByVal typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays,
              ByVal typConnection As IConnectionVars) As Boolean

        ' The argument's ID is read outside any Try, so passing Nothing throws to the caller
        ' instead of being reported.
        Dim typExisting As cls_SalesOrderTemplateScheduleDays = GetSalesOrderTemplateScheduleDays(typSalesOrderTemplateScheduleDays.ID, typConnection)
        If typExisting Is Nothing Then Return False

        ' An ID of 0 on the looked-up object is taken to mean no stored row, so the record is
        ' inserted; any other ID updates that row.
        If typExisting.ID = 0 Then
            Return InsertSalesOrderTemplateScheduleDays(typSalesOrderTemplateScheduleDays, typConnection)
        Else
            Return UpdateSalesOrderTemplateScheduleDays(typSalesOrderTemplateScheduleDays, typConnection)
        End If

    End Function

#End Region

#Region " SQL Function "

    ''' <summary>
    ''' ID is not written; only the parent schedule ID and the day value go in, as unquoted text.
    ''' Example: schedule ID 12 and day 3 give INSERT INTO [SalesOrderTemplateScheduleDays] (
    ''' [SalesOrderTemplateScheduleID] , [DayOfWeekEnum] ) VALUES ( 12, 3 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderTemplateScheduleDays(
            ByVal typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays,
            ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_SalesOrderTemplateScheduleDays = ""

        Try
            With typSalesOrderTemplateScheduleDays
                GetSQL_Insert_SalesOrderTemplateScheduleDays = " INSERT INTO [SalesOrderTemplateScheduleDays] "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += " ( "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += "  [SalesOrderTemplateScheduleID] "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += ", [DayOfWeekEnum] "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += " ) "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += " VALUES "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += " ( "
                GetSQL_Insert_SalesOrderTemplateScheduleDays += "  " & .SalesOrderTemplateScheduleID
                GetSQL_Insert_SalesOrderTemplateScheduleDays += ", " & .DayOfWeekEnum
                GetSQL_Insert_SalesOrderTemplateScheduleDays += " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives a statement that calls LogCriticalError with this
            ' method's name in place of the insert.
            GetSQL_Insert_SalesOrderTemplateScheduleDays = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites both data columns of the row whose ID matches. Example: ID 7, schedule 12 and day 3
    ''' give UPDATE [SalesOrderTemplateScheduleDays] SET [SalesOrderTemplateScheduleID] = 12,
    ''' [DayOfWeekEnum] = 3 WHERE [ID] = 7. An ID that matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderTemplateScheduleDays(
            ByVal typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays,
            ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_SalesOrderTemplateScheduleDays = ""

        Try
            With typSalesOrderTemplateScheduleDays
                GetSQL_Update_SalesOrderTemplateScheduleDays = " UPDATE [SalesOrderTemplateScheduleDays] "
                GetSQL_Update_SalesOrderTemplateScheduleDays += " SET "
                GetSQL_Update_SalesOrderTemplateScheduleDays += " [SalesOrderTemplateScheduleID] = " & .SalesOrderTemplateScheduleID
                GetSQL_Update_SalesOrderTemplateScheduleDays += ", [DayOfWeekEnum] = " & .DayOfWeekEnum
                GetSQL_Update_SalesOrderTemplateScheduleDays += " WHERE "
                GetSQL_Update_SalesOrderTemplateScheduleDays += " [ID] "
                GetSQL_Update_SalesOrderTemplateScheduleDays += " = "
                GetSQL_Update_SalesOrderTemplateScheduleDays += CStr(.ID)
            End With

        Catch ex As Exception
            GetSQL_Update_SalesOrderTemplateScheduleDays = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Only builds the statement; running it is left to the caller. There is no "" preset as in the
    ''' other builders, but the Try and the Catch each assign the result.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderTemplateScheduleDays(
            ByVal typSalesOrderTemplateScheduleDays As cls_SalesOrderTemplateScheduleDays,
            ByVal typConnection As IConnectionVars) As String

        Try
            GetSQL_Delete_SalesOrderTemplateScheduleDays = " DELETE [SalesOrderTemplateScheduleDays] "
            GetSQL_Delete_SalesOrderTemplateScheduleDays += " WHERE "
            GetSQL_Delete_SalesOrderTemplateScheduleDays += " [ID] = " & typSalesOrderTemplateScheduleDays.ID

        Catch ex As Exception
            GetSQL_Delete_SalesOrderTemplateScheduleDays = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "GetSQL"

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
    ''' space and WHERE keyword, as in " WHERE [ID] = 7". The default empty string selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderTemplateScheduleDays(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Try
            GetSQL_SalesOrderTemplateScheduleDays = " SELECT "
            GetSQL_SalesOrderTemplateScheduleDays += "  [ID] "
            GetSQL_SalesOrderTemplateScheduleDays += ", [SalesOrderTemplateScheduleID] "
            GetSQL_SalesOrderTemplateScheduleDays += ", [DayOfWeekEnum] "
            GetSQL_SalesOrderTemplateScheduleDays += " FROM [SalesOrderTemplateScheduleDays] "
            GetSQL_SalesOrderTemplateScheduleDays += sCondition

        Catch eError As Exception
            GetSQL_SalesOrderTemplateScheduleDays = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the ID and returns whatever the string overload returns,
    ''' including Nothing after an error. The object created just below is replaced by that result.
    ''' </summary>
    Public Shared Function GetSalesOrderTemplateScheduleDays(ByVal lSalesOrderTemplateScheduleDaysID As Long, ByVal typConnection As IConnectionVars) As cls_SalesOrderTemplateScheduleDays

        Dim typSalesOrderTemplateScheduleDays As New cls_SalesOrderTemplateScheduleDays

        Try
            typSalesOrderTemplateScheduleDays = GetSalesOrderTemplateScheduleDays(" WHERE [ID] = " & lSalesOrderTemplateScheduleDaysID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderTemplateScheduleDays

    End Function

    ''' <summary>
    ''' When several rows match, only the first is returned. When none match, a new empty object is
    ''' returned. After a caught exception no Return runs, so the result is Nothing. An error from
    ''' the emptiness check also gives Nothing.
    ''' </summary>
    Public Shared Function GetSalesOrderTemplateScheduleDays(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SalesOrderTemplateScheduleDays

        Try
            Dim sSQL As String = GetSQL_SalesOrderTemplateScheduleDays(typConnection, sSearchClause)

            Dim lstSalesOrderTemplateScheduleDays As List(Of cls_SalesOrderTemplateScheduleDays)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Checked here as well as inside Populate so that a query error gives Nothing rather
            ' than an empty object. This lets SaveSalesOrderTemplateScheduleDays tell a failure
            ' apart from a missing row.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.ErrorValue Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If

            lstSalesOrderTemplateScheduleDays = Populate_SalesOrderTemplateScheduleDaysList(
                dtsDataset, typConnection)

            If lstSalesOrderTemplateScheduleDays.Count > 0 Then
                Return lstSalesOrderTemplateScheduleDays(0)
            Else
                Return New cls_SalesOrderTemplateScheduleDays
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Never returns Nothing: a query error, an empty result or an exception all give an empty
    ''' list, or the rows read before a conversion failure. Callers therefore cannot tell an error
    ''' from no rows.
    ''' </summary>
    Public Shared Function GetSalesOrderTemplateScheduleDaysList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderTemplateScheduleDays)

        GetSalesOrderTemplateScheduleDaysList = New List(Of cls_SalesOrderTemplateScheduleDays)

        Try
            Dim sSQL As String = GetSQL_SalesOrderTemplateScheduleDays(typConnection, sSearchClause)

            GetSalesOrderTemplateScheduleDaysList = Populate_SalesOrderTemplateScheduleDaysList(
                typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
