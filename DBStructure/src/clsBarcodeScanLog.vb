' Moves BarcodeScanLog table rows to and from cls_BarcodeScanLog objects and builds the SQL text
' that reads and writes them. Reads build a SELECT with GetSQL_BarcodeScanLog and run it through
' typConnection.dbcConnector. The resulting DataSet, or each of its DataRows, goes to a
' Populate_BarcodeScanLog overload. Writes build statement text with a GetSQL_ method and run it
' inside a connector transaction. Each method catches its own exceptions and reports them through
' typConnection.chlHandler.Err_Handler, then returns its default: a blank entity, an empty list,
' False or the SQL text built so far.
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsBarcodeScanLog

#Region "Populate"

    ''' <summary>
    ''' Maps row iRow of the first table only when DatasetIsEmpty returns False. If a column read
    ''' fails partway, the exception is caught and the object comes back with only the fields before
    ''' that column set. An iRow past the last row is handled the same way.
    ''' </summary>
    Public Shared Function Populate_BarcodeScanLog(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_BarcodeScanLog

        Dim typBarcodeScanLog As New cls_BarcodeScanLog

        Try

            ' No case handles True, so an empty result returns a freshly constructed object with
            ' no report. Callers cannot tell "not found" from a real row except by inspecting the
            ' fields.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)

                        ' Only ScanDate and DateCreated are checked for DBNull. The other columns
                        ' are assigned as read, so they are expected to hold values that convert
                        ' to the property types.
                        typBarcodeScanLog.ID = .Item("ID")
                        ' ToString turns a NULL Barcode into an empty string. The insert and
                        ' update builders reject that value.
                        typBarcodeScanLog.Barcode = .Item("Barcode").ToString
                        ' A NULL ScanDate leaves the property at whatever the new object was
                        ' constructed with.
                        If Not IsDBNull(.Item("ScanDate")) Then
                            typBarcodeScanLog.ScanDate = .Item("ScanDate")
                        End If
                        typBarcodeScanLog.UserID = .Item("UserID")
                        typBarcodeScanLog.WarehouseID = .Item("WarehouseID")
                        typBarcodeScanLog.DepotID = .Item("DepotID")
                        typBarcodeScanLog.ManifestID = .Item("ManifestID")
                        typBarcodeScanLog.ScanActionID = .Item("ScanActionID")
                        typBarcodeScanLog.ManifestQueueID = .Item("ManifestQueueID")
                        typBarcodeScanLog.DepotDockLocationID = .Item("DepotDockLocationID")
                        typBarcodeScanLog.ScanQuantity = .Item("ScanQuantity")
                        typBarcodeScanLog.CNItemLineID = .Item("CNItemLineID")
                        typBarcodeScanLog.TransportPackageID = .Item("TransportPackageID")
                        If Not IsDBNull(.Item("DateCreated")) Then
                            typBarcodeScanLog.DateCreated = .Item("DateCreated")
                        End If

                    End With

                Case TrueFalseErrorType.Error
                    ' Error case: the connector's stored exception is reported. The blank object
                    ' is still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBarcodeScanLog
    End Function

    ''' <summary>
    ''' Same column mapping as the DataSet overload, applied to one row. A Nothing row returns a
    ''' blank object with no report. Both overloads and the SELECT column list must be kept in step.
    ''' </summary>
    Public Shared Function Populate_BarcodeScanLog(dr As DataRow, typConnection As IConnectionVars) As cls_BarcodeScanLog

        Dim typBarcodeScanLog As New cls_BarcodeScanLog

        Try

            If dr IsNot Nothing Then

                With dr

                    typBarcodeScanLog.ID = .Item("ID")
                    typBarcodeScanLog.Barcode = .Item("Barcode").ToString
                    If Not IsDBNull(.Item("ScanDate")) Then
                        typBarcodeScanLog.ScanDate = .Item("ScanDate")
                    End If
                    typBarcodeScanLog.UserID = .Item("UserID")
                    typBarcodeScanLog.WarehouseID = .Item("WarehouseID")
                    typBarcodeScanLog.DepotID = .Item("DepotID")
                    typBarcodeScanLog.ManifestID = .Item("ManifestID")
                    typBarcodeScanLog.ScanActionID = .Item("ScanActionID")
                    typBarcodeScanLog.ManifestQueueID = .Item("ManifestQueueID")
                    typBarcodeScanLog.DepotDockLocationID = .Item("DepotDockLocationID")
                    typBarcodeScanLog.ScanQuantity = .Item("ScanQuantity")
                    typBarcodeScanLog.CNItemLineID = .Item("CNItemLineID")
                    typBarcodeScanLog.TransportPackageID = .Item("TransportPackageID")
                    If Not IsDBNull(.Item("DateCreated")) Then
                        typBarcodeScanLog.DateCreated = .Item("DateCreated")
                    End If

                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBarcodeScanLog
    End Function
#End Region

#Region "All Procedures"

    ''' <summary>
    ''' With bWithinTxn True the caller has already begun the transaction and owns commit and
    ''' rollback. This method then only executes the statement and returns its result. It does not
    ''' report a False result, and it does not roll back after an exception.
    ''' </summary>
    Public Shared Function UpdateBarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' The builder returns an empty string for an empty Barcode. It returns an EXEC
            ' LogCriticalError statement after an exception, and either text is what
            ' ExecTransaction is then given.
            sSQL = GetSQL_Update_BarcodeScanLog(typBarcodeScanLog, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bWithinTxn Then
                If bReturn Then
                    ' The commit result replaces bReturn, so a failed commit also falls into the
                    ' rollback-and-report branch below.
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If

                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Always opens, commits or rolls back its own transaction, so it cannot be combined with other
    ''' statements in a caller's transaction.
    ''' </summary>
    Public Shared Function InsertBarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_BarcodeScanLog(typBarcodeScanLog, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Resets the connector's stored error once it has been reported, so a later
                ' GetErrorException does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            ' Rolls back unconditionally, because BeginTransaction is the first call in the Try
            ' block.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
#End Region

#Region "SQL Statements"

#Region "Insert SQL"
    ''' <summary>
    ''' ID is not listed, so its value comes from the database rather than the entity. DateCreated
    ''' is set by GetDate() regardless of the entity's DateCreated. The column list and value list
    ''' must stay in the same order: DateCreated comes before TransportPackageID in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_BarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typBarcodeScanLog

                ' VB string equality treats Nothing as equal to "", so both a missing and an empty
                ' Barcode are reported here. In either case no SQL is produced.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [BarcodeScanLog] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Barcode] "
                sSQL = sSQL & ", [ScanDate] "
                sSQL = sSQL & ", [UserID] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [DepotID] "
                sSQL = sSQL & ", [ManifestID] "
                sSQL = sSQL & ", [ScanActionID] "
                sSQL = sSQL & ", [ManifestQueueID] "
                sSQL = sSQL & ", [DepotDockLocationID] "
                sSQL = sSQL & ", [ScanQuantity] "
                sSQL = sSQL & ", [CNItemLineID] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [TransportPackageID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Only the text and date values go through the connector's Str2SQL and Date2SQL
                ' formatters. The numeric IDs below are concatenated as their plain string form;
                ' for example, a UserID of 5 appends ", 5".
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ScanDate)
                sSQL = sSQL & ", " & .UserID
                sSQL = sSQL & ", " & .WarehouseID
                sSQL = sSQL & ", " & .DepotID
                sSQL = sSQL & ", " & .ManifestID
                sSQL = sSQL & ", " & .ScanActionID
                sSQL = sSQL & ", " & .ManifestQueueID
                sSQL = sSQL & ", " & .DepotDockLocationID
                sSQL = sSQL & ", " & .ScanQuantity
                sSQL = sSQL & ", " & .CNItemLineID
                ' GetDate() is evaluated by SQL Server at execution time, so DateCreated reflects
                ' the server clock.
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & ", " & .TransportPackageID
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            ' The returned text becomes a call to LogCriticalError with this method's name. Any
            ' caller that executes the result runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Update SQL"
    ''' <summary>
    ''' Sets every column except ID, DateCreated and TransportPackageID; those three keep their
    ''' stored values. The row is matched by ID, so an entity with ID 42 ends the statement with "
    ''' WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_BarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typBarcodeScanLog

                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [BarcodeScanLog] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL = sSQL & ", [ScanDate] = " & typConnection.dbcConnector.Date2SQL(.ScanDate)
                sSQL = sSQL & ", [UserID] = " & .UserID
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [DepotID] = " & .DepotID
                sSQL = sSQL & ", [ManifestID] = " & .ManifestID
                sSQL = sSQL & ", [ScanActionID] = " & .ScanActionID
                sSQL = sSQL & ", [ManifestQueueID] = " & .ManifestQueueID
                sSQL = sSQL & ", [DepotDockLocationID] = " & .DepotDockLocationID
                sSQL = sSQL & ", [ScanQuantity] = " & .ScanQuantity
                sSQL = sSQL & ", [CNItemLineID] = " & .CNItemLineID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With

        Catch ex As Exception
            ' As in the insert builder, the failure path returns an executable LogCriticalError
            ' call rather than an empty string.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Delete SQL"
    ''' <summary>
    ''' Unlike the insert and update builders, this does not check Barcode; only ID is used. "
    ''' DELETE [BarcodeScanLog] " without FROM is valid T-SQL.
    ''' </summary>
    Public Shared Function GetSQL_Delete_BarcodeScanLog(typBarcodeScanLog As cls_BarcodeScanLog, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [BarcodeScanLog] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typBarcodeScanLog.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Select SQL"
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause. It must therefore carry its own
    ''' leading space and keyword, as in " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_BarcodeScanLog(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Barcode] "
            sSQL = sSQL & ", [ScanDate] "
            sSQL = sSQL & ", [UserID] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & ", [DepotID] "
            sSQL = sSQL & ", [ManifestID] "
            sSQL = sSQL & ", [ScanActionID] "
            sSQL = sSQL & ", [ManifestQueueID] "
            sSQL = sSQL & ", [DepotDockLocationID] "
            sSQL = sSQL & ", [ScanQuantity] "
            sSQL = sSQL & ", [CNItemLineID] "
            ' This column list supplies the names that both Populate_BarcodeScanLog overloads read
            ' by name. Removing a column here makes those reads fail.
            sSQL = sSQL & ", [TransportPackageID] "
            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & " FROM [BarcodeScanLog] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#End Region

#Region "Retrieve Entities"

    ''' <summary>
    ''' Turns the numeric ID into a search clause. For example, 17 becomes " WHERE [ID] = 17", which
    ''' is then handled by the string overload.
    ''' </summary>
    Public Shared Function GetBarcodeScanLog(lBarcodeScanLogID As Long, typConnection As IConnectionVars) As cls_BarcodeScanLog

        Dim typBarcodeScanLog As New cls_BarcodeScanLog

        Try

            typBarcodeScanLog = GetBarcodeScanLog(" WHERE [ID] = " & lBarcodeScanLogID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBarcodeScanLog
    End Function

    ''' <summary>
    ''' When several rows match, only the first is mapped, because the DataSet overload of
    ''' Populate_BarcodeScanLog reads row 0 by default.
    ''' </summary>
    Public Shared Function GetBarcodeScanLog(sSearchClause As String, typConnection As IConnectionVars) As cls_BarcodeScanLog

        Dim typBarcodeScanLog As New cls_BarcodeScanLog

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_BarcodeScanLog(typConnection, sSearchClause)
            ' The DataSet goes straight to Populate_BarcodeScanLog. Empty and error results are
            ' handled there rather than here.
            typBarcodeScanLog = Populate_BarcodeScanLog(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBarcodeScanLog
    End Function
    ''' <summary>
    ''' No match gives an empty list. A connector error is reported, then cleared, and an empty list
    ''' is returned.
    ''' </summary>
    Public Shared Function GetBarcodeScanLogs(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_BarcodeScanLog)

        Dim lstBarcodeScanLogs As New List(Of cls_BarcodeScanLog)

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_BarcodeScanLog(typConnection, sSearchClause)

            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case TrueFalseErrorType.False
                    ' Each row is mapped by the DataRow overload. That overload swallows its own
                    ' errors, so a row that fails partway is still added with only its earlier
                    ' fields set.
                    For Each dr As DataRow In dstDataset.Tables(0).Rows
                        Dim typBarcodeScanLog As cls_BarcodeScanLog = Populate_BarcodeScanLog(dr, typConnection)
                        lstBarcodeScanLogs.Add(typBarcodeScanLog)
                    Next

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstBarcodeScanLogs
    End Function

#End Region


End Class
