' Loads, saves and edits opening-time rows in the OpenTimes table, each tied to a Type and a
' SenderReceiverID, with SenderReceiverID 0 holding the defaults for a type. Reads go through
' GetSQL_OpenTimes, which joins the day parameters to supply day codes and HH:mm times, and
' through Populate_OpenTimes, which turns one result row back into a cls_OpenTimes entity with the
' help of TimeToDate. Saving a whole grid deletes every row for the owner and then reinserts each
' filled row through InsertOpenTimes, which resolves day enums and may move a closing time before
' running its INSERT in a transaction. The grid-editing methods share the static grid, view,
' connection and column-index fields, so SetTableStyle must run before cell edits or ValidateGrid,
' and only the most recently set up grid is tracked.
Imports LANTAVIA.Enums
Imports System.Runtime.InteropServices
Imports System.Math
Imports CentralHandlerLibrary
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Columns

Public Class clsOpenTimes

    ''' <summary>
    ''' Grid, view and connection set by SetTableStyle or InitialiseOpenTimesGrid and read later by
    ''' the shared event handler, which gets no grid argument of its own.
    ''' </summary>
    Private Shared _grdXtraGrid As LANTAVIAGrid.XtraDBGrid
    Private Shared _gdvGridView As LANTAVIAGrid.XtraDBGridView
    ''' <summary>
    ''' Set while gdvGrid_CellValueChanged is running, so that the cell writes it makes do not run
    ''' the handler again for the same edit.
    ''' </summary>
    Private Shared _bIsLoading As Boolean
    Private Shared _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Column positions cached by SetTableStyle; colValueChangedXtraDBGrid and ValidateGrid address
    ''' cells by these indexes, and they stay 0 until SetTableStyle has run.
    ''' </summary>
    Private Shared _iColStartDayID As Integer
    Private Shared _iColEndDayID As Integer
    Private Shared _iColStartDayCode As Integer
    Private Shared _iColStartTime As Integer
    Private Shared _iColEndTime As Integer

    ''' <summary>
    ''' Builds an entity from row iRow of the first table; if the dataset is empty the new entity is
    ''' returned with its initial values, and if the emptiness check fails or a column read throws,
    ''' the error handler runs and the entity is returned as far as it was filled.
    ''' </summary>
    Public Shared Function Populate_OpenTimes(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_OpenTimes
        Dim typOpenTimes As New LANTAVIA.Entities.cls_OpenTimes
        Try
            Dim enumResult As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enumResult <> TrueFalseErrorType.ErrorOccured Then
                ' DatasetIsEmpty reports False when the dataset holds rows, so only that case
                ' reads row iRow.
                If enumResult = TrueFalseErrorType.False Then
                    Dim drwRow As DataRow
                    drwRow = dtsDataset.Tables(0).Rows(iRow)
                    typOpenTimes.ID = drwRow("ID")
                    typOpenTimes.Type = drwRow("Type")
                    typOpenTimes.SenderReceiverID = drwRow("SenderReceiverID")

                    typOpenTimes.StartDayEnum = drwRow("StartDayEnum")
                    typOpenTimes.StartDayID = drwRow("StartDayID")
                    ' Times come from the query as text such as "09:30", and TimeToDate turns them
                    ' into a DateTime on 1900/01/01; blank or NULL values leave the entity's time
                    ' unset.
                    If Not IsDBNull(drwRow("StartTime")) AndAlso drwRow("StartTime").ToString().Trim() <> "" Then
                        typOpenTimes.StartTime = TimeToDate(typConnection, CStr(drwRow("StartTime")))
                    End If

                    typOpenTimes.EndDayEnum = drwRow("EndDayEnum")
                    typOpenTimes.EndDayID = drwRow("EndDayID")
                    If Not IsDBNull(drwRow("EndTime")) AndAlso drwRow("EndTime").ToString().Trim() <> "" Then
                        typOpenTimes.EndTime = TimeToDate(typConnection, CStr(drwRow("EndTime")))
                    End If

                    'very rare cases when a day has been manually deleted from the params
                    typOpenTimes.Description = drwRow("Description").ToString
                    ' The day codes come only from the joined query in GetSQL_OpenTimes, so
                    ' datasets without those columns are still accepted, and NULL codes from an
                    ' unmatched join are skipped.
                    If dtsDataset.Tables(0).Columns.Contains("StartDayCode") Then
                        If Not IsDBNull(drwRow("StartDayCode")) Then typOpenTimes._StartDayCode = drwRow("StartDayCode")
                        If Not IsDBNull(drwRow("EndDayCode")) Then typOpenTimes._EndDayCode = drwRow("EndDayCode")
                    End If

                    drwRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typOpenTimes
    End Function

    ''' <summary>
    ''' Replaces every stored row for this Type and SenderReceiverID with the rows of dtsOpenTimes,
    ''' so rows removed from the grid disappear from the table. The delete and each insert are
    ''' separate commands, and the result is that of the last insert, or of the delete when no row
    ''' is inserted.
    ''' </summary>
    Public Shared Function UpdateOpenTimesDataset(ByVal dtsOpenTimes As DataSet, ByVal iType As Integer, ByVal lSenderReceiverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdateOpenTimesDataset = False
        Try
            Dim sSQL As String = ""
            Dim iRow As Integer
            Dim typOpenTimes As New LANTAVIA.Entities.cls_OpenTimes
            ' An exception from the delete is reported here and the method goes on to the inserts.
            Try
                sSQL = " DELETE [OpenTimes] "
                sSQL += " WHERE "
                sSQL += " Type = " & iType & " AND SenderReceiverID = " & lSenderReceiverID
                UpdateOpenTimesDataset = typConnection.dbcConnector.ExecSQL(sSQL)
                If UpdateOpenTimesDataset = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                sSQL = ""
            End Try

            ' Each row is reread through Populate_OpenTimes and stamped with the owner, so rows
            ' whose Type or SenderReceiverID differ are still saved under this owner.
            For iRow = 0 To dtsOpenTimes.Tables(0).Rows.Count - 1
                typOpenTimes = Populate_OpenTimes(dtsOpenTimes, typConnection, iRow)
                typOpenTimes.Type = iType
                typOpenTimes.SenderReceiverID = lSenderReceiverID
                ' Only rows with a positive StartDayID are inserted, so rows without a resolved
                ' day, such as the blank trailing row the grid keeps, are left out.
                If typOpenTimes.StartDayID > 0 Then UpdateOpenTimesDataset = InsertOpenTimes(typOpenTimes, typConnection)
            Next

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Writes one entity back by its ID inside a transaction; a failed execute or commit rolls back
    ''' and reports the connector's stored error, and False is returned.
    ''' </summary>
    Public Shared Function UpdateOpenTimes(ByVal typOpenTimes As LANTAVIA.Entities.cls_OpenTimes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdateOpenTimes = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_OpenTimes(typOpenTimes, typConnection)
            UpdateOpenTimes = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateOpenTimes Then UpdateOpenTimes = typConnection.dbcConnector.CommitTransaction()
            If UpdateOpenTimes = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Completes an entity and inserts it as one row in its own transaction. Times are moved onto
    ''' 1900/01/01, day enums are looked up from the DAYOFWEEK parameters, a missing end day is
    ''' copied from the start day, and an end time earlier than the start on the same day may be
    ''' moved by twelve hours.
    ''' </summary>
    Public Shared Function InsertOpenTimes(ByVal typOpenTimes As LANTAVIA.Entities.cls_OpenTimes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertOpenTimes = False
        Try
            Dim sSQL As String = ""
            Dim typDayOfWeek As LANTAVIA.Entities.cls_Param = New LANTAVIA.Entities.cls_Param

            Dim typOT As LANTAVIA.Entities.cls_OpenTimes = typOpenTimes

            ' Only the time of day is kept, so that stored times on different rows compare by
            ' clock time alone.
            typOT.StartTime = Format(typOT.StartTime, "1900/01/01 HH:mm:ss")
            typOT.EndTime = Format(typOT.EndTime, "1900/01/01 HH:mm:ss")

            If typOT.StartDayID > 0 Then
                typDayOfWeek = typConnection.prmParameters.GetParamClass("DAYOFWEEK", typOT.StartDayID)
                ' The enum value stored for a day is the NumField1 of its DAYOFWEEK parameter.
                typOT.StartDayEnum = typDayOfWeek.NumField1
            End If
            ' An EndDayID of 0 means the row ends on the day it opens, so the start day and its
            ' enum are copied; a negative EndDayID matches neither branch and is left as it is.
            If typOT.EndDayID = 0 Or typOT.EndDayID = typOT.StartDayID Then
                typOT.EndDayID = typOT.StartDayID
                typOT.EndDayEnum = typOT.StartDayEnum
            ElseIf typOT.EndDayID > 0 Then
                typDayOfWeek = typConnection.prmParameters.GetParamClass("DAYOFWEEK", typOT.EndDayID)
                typOT.EndDayEnum = typDayOfWeek.NumField1
            End If

            'on all days only except sunday end day can be 11pm to 5 am of following day
            If typOpenTimes.StartDayID = typOpenTimes.EndDayID AndAlso typOpenTimes.EndTime < typOpenTimes.StartTime Then
                'user should input 11pm and not 11 am
                If typOpenTimes.EndTime.Hour < 12 Then
                    typOpenTimes.EndTime = typOpenTimes.EndTime.AddHours(12)
                End If
            End If

            typOT = Nothing

            ' The insert runs in a transaction of its own, and on failure the stored connector
            ' error is reported and then cleared so it is not reported again by a later call.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_OpenTimes(typOpenTimes, typConnection)
            InsertOpenTimes = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertOpenTimes Then InsertOpenTimes = typConnection.dbcConnector.CommitTransaction()
            If InsertOpenTimes = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one entity; the VALUES list must stay in the same order as the
    ''' column list. Times are moved to 1900/01/01 again here, so the text is the same whether or
    ''' not InsertOpenTimes did it first. On an exception an empty string is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_OpenTimes(ByVal typOpenTimes As LANTAVIA.Entities.cls_OpenTimes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_OpenTimes = ""
        Try
            Dim typOT As LANTAVIA.Entities.cls_OpenTimes = typOpenTimes

            typOT.StartTime = Format(typOT.StartTime, "1900/01/01 HH:mm:ss")
            typOT.EndTime = Format(typOT.EndTime, "1900/01/01 HH:mm:ss")

            GetSQL_Insert_OpenTimes = " INSERT INTO [OpenTimes] "
            GetSQL_Insert_OpenTimes += " ( "
            GetSQL_Insert_OpenTimes += "  [Type] "
            GetSQL_Insert_OpenTimes += ", [SenderReceiverID] "
            GetSQL_Insert_OpenTimes += ", [StartDayEnum] "
            GetSQL_Insert_OpenTimes += ", [StartTime] "
            GetSQL_Insert_OpenTimes += ", [StartDayID] "
            GetSQL_Insert_OpenTimes += ", [EndDayEnum] "
            GetSQL_Insert_OpenTimes += ", [EndTime] "
            GetSQL_Insert_OpenTimes += ", [EndDayID] "
            GetSQL_Insert_OpenTimes += ", [Description] "
            GetSQL_Insert_OpenTimes += " ) "
            GetSQL_Insert_OpenTimes += " VALUES "
            GetSQL_Insert_OpenTimes += " ( "
            GetSQL_Insert_OpenTimes += "  " & typOT.Type
            GetSQL_Insert_OpenTimes += ", " & typOT.SenderReceiverID
            GetSQL_Insert_OpenTimes += ", " & typOT.StartDayEnum
            ' Date2SQL and Str2SQL turn the values into SQL literal text; numeric fields are added
            ' as they are.
            GetSQL_Insert_OpenTimes += ", " & typConnection.dbcConnector.Date2SQL(typOT.StartTime)
            GetSQL_Insert_OpenTimes += ", " & typOT.StartDayID
            GetSQL_Insert_OpenTimes += ", " & typOT.EndDayEnum
            GetSQL_Insert_OpenTimes += ", " & typConnection.dbcConnector.Date2SQL(typOT.EndTime)
            GetSQL_Insert_OpenTimes += ", " & typOT.EndDayID
            GetSQL_Insert_OpenTimes += ", " & typConnection.dbcConnector.Str2SQL(typOT.Description)
            GetSQL_Insert_OpenTimes += " ) "
            typOT = Nothing
            ' Leaves before the catch block, which is the only place that resets the result to an
            ' empty string.
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            GetSQL_Insert_OpenTimes = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row whose ID matches the entity's ID; the
    ''' times are written as they are, without the 1900/01/01 step used by the INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Update_OpenTimes(ByVal typOpenTimes As LANTAVIA.Entities.cls_OpenTimes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_OpenTimes = ""
        Try
            Dim typOT As LANTAVIA.Entities.cls_OpenTimes = typOpenTimes

            GetSQL_Update_OpenTimes = " UPDATE [OpenTimes] "
            GetSQL_Update_OpenTimes += " SET "
            GetSQL_Update_OpenTimes += "  [Type] = " & typOT.Type
            GetSQL_Update_OpenTimes += ", [SenderReceiverID] = " & typOT.SenderReceiverID
            GetSQL_Update_OpenTimes += ", [StartDayEnum] = " & typOT.StartDayEnum
            GetSQL_Update_OpenTimes += ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(typOT.StartTime)
            GetSQL_Update_OpenTimes += ", [StartDayID] = " & typOT.StartDayID
            GetSQL_Update_OpenTimes += ", [EndDayEnum] = " & typOT.EndDayEnum
            GetSQL_Update_OpenTimes += ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(typOT.EndTime)
            GetSQL_Update_OpenTimes += ", [EndDayID] = " & typOT.EndDayID
            GetSQL_Update_OpenTimes += ", [Description] = " & typConnection.dbcConnector.Str2SQL(typOT.Description)
            GetSQL_Update_OpenTimes += " WHERE "
            GetSQL_Update_OpenTimes += " [ID] "
            GetSQL_Update_OpenTimes += " = "
            GetSQL_Update_OpenTimes &= typOT.ID
            typOT = Nothing
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            GetSQL_Update_OpenTimes = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row with the entity's ID, returning an empty string if
    ''' building it throws.
    ''' </summary>
    Public Shared Function GetSQL_Delete_OpenTimes(ByVal typOpenTimes As LANTAVIA.Entities.cls_OpenTimes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_OpenTimes = ""
        Try
            GetSQL_Delete_OpenTimes = " DELETE [OpenTimes] "
            GetSQL_Delete_OpenTimes += " WHERE "
            GetSQL_Delete_OpenTimes += " [ID] = " & typOpenTimes.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            GetSQL_Delete_OpenTimes = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT used by every read in this class; sCondition is added as raw text after
    ''' the joins, so it must start with WHERE or ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_OpenTimes(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_OpenTimes = ""
        Try
            GetSQL_OpenTimes = " SELECT "
            GetSQL_OpenTimes += " OT.[ID] "
            GetSQL_OpenTimes += ", OT.[Type] "
            GetSQL_OpenTimes += ", OT.[SenderReceiverID] "

            GetSQL_OpenTimes += ", OT.[StartDayEnum] "
            ' CONVERT style 108 gives hh:mi:ss, and VARCHAR(5) keeps only the first five
            ' characters, so 17:45:00 comes back as "17:45".
            GetSQL_OpenTimes += ", CONVERT (VARCHAR(5), OT.[StartTime], 108) as StartTime "
            GetSQL_OpenTimes += ", OT.[StartDayID] "
            GetSQL_OpenTimes += ", PDS.Code as StartDayCode "
            GetSQL_OpenTimes += ", OT.[EndDayEnum] "
            GetSQL_OpenTimes += ", CONVERT (VARCHAR(5), OT.[EndTime], 108) as EndTime "
            GetSQL_OpenTimes += ", OT.[EndDayID] "
            GetSQL_OpenTimes += ", PDE.Code as EndDayCode "
            GetSQL_OpenTimes += ", OT.[Description] "

            GetSQL_OpenTimes += " FROM [OpenTimes] as OT "
            ' LEFT JOIN keeps open-time rows whose day parameter no longer exists; their day codes
            ' come back NULL, which Populate_OpenTimes skips.
            GetSQL_OpenTimes += " LEFT JOIN Param as PDS ON PDS.ID = OT.StartDayID "
            GetSQL_OpenTimes += " LEFT JOIN Param as PDE ON PDE.ID = OT.EndDayID "
            GetSQL_OpenTimes += sCondition
            ' The check is case-insensitive, so a caller's "order by" in any case stops the
            ' default sort by day enum and start time from being added.
            If sCondition.ToUpper.Contains("ORDER BY") = False Then GetSQL_OpenTimes += " ORDER BY StartDayEnum, StartTime"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            GetSQL_OpenTimes = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows for one owner, or the type's defaults when bDefaultOnly is set. With
    ''' bDefaultOnly off, SenderReceiverID must be both nonzero and equal to lReferenceID, so an
    ''' lReferenceID of 0 returns no rows instead of the defaults. The dataset is returned even when
    ''' the emptiness check reports an error.
    ''' </summary>
    Public Shared Function GetOpenTimesDataSet(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                               ByVal eReferenceType As LANTAVIA.Enums.ReferenceType, _
                                               ByVal lReferenceID As Long, _
                                               Optional ByVal bDefaultOnly As Boolean = False) As DataSet
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE Type = " & eReferenceType

            If bDefaultOnly Then
                sCondition &= " AND SenderReceiverID = 0"
            Else
                sCondition &= " AND SenderReceiverID <> 0"
                sCondition &= " AND SenderReceiverID = " & lReferenceID
            End If

            sSQL = GetSQL_OpenTimes(typConnection, sCondition)

            GetOpenTimesDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(GetOpenTimesDataSet) = LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' SetDefault is applied only when the emptiness check did not report an error.
                gcmlFunction.SetDefault(GetOpenTimesDataSet, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Runs sSearchClause through GetSQL_OpenTimes and returns an entity built from the first row,
    ''' or a new entity when nothing matches.
    ''' </summary>
    Public Shared Function GetOpenTimes(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_OpenTimes
        GetOpenTimes = New LANTAVIA.Entities.cls_OpenTimes
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_OpenTimes(typConnection, sSearchClause)

            GetOpenTimes = Populate_OpenTimes(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Sets up the columns, caches their indexes and attaches the cell-change handler; a grid that
    ''' already has table styles is left unchanged, so repeat calls do nothing.
    ''' </summary>
    Public Shared Sub SetTableStyle(ByRef grdOpenTimes As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            If grdOpenTimes.TableStyles.Count() > 0 Then
                Exit Sub
            End If
            _typConnection = typConnection
            _grdXtraGrid = grdOpenTimes
            _gdvGridView = grdOpenTimes.MainView
            _typConnection = typConnection

            Dim ID_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim SenderReceiverID_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim StartDayCode_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim StartDayEnum_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim StartTime_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim StartDayID_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim EndDayCode_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim EndDayEnum_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim EndTime_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim EndDayID_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn
            Dim Description_DataGridTextBoxColStyle As LANTAVIAGrid.DataGridTextColumn = New LANTAVIAGrid.DataGridTextColumn

            ' Every column is declared here, since cells are read by name and index, but only the
            ' day code and the two times get captions and nonzero widths.
            gcmlFunction.SetGridCol(ID_DataGridTextBoxColStyle, "ID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(SenderReceiverID_DataGridTextBoxColStyle, "SenderReceiverID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(StartDayEnum_DataGridTextBoxColStyle, "StartDayEnum", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(StartDayCode_DataGridTextBoxColStyle, "StartDayCode", "Open Day", 50, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(StartTime_DataGridTextBoxColStyle, "StartTime", "Opening Time", 80, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(StartDayID_DataGridTextBoxColStyle, "StartDayID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(EndDayCode_DataGridTextBoxColStyle, "EndDayCode", "EndDay", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(EndDayEnum_DataGridTextBoxColStyle, "EndDayEnum", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(EndTime_DataGridTextBoxColStyle, "EndTime", "Closing Time", 80, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(EndDayID_DataGridTextBoxColStyle, "EndDayID", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(Description_DataGridTextBoxColStyle, "Description", "", 0, grdOpenTimes, HorizontalAlignment.Left, "", 1)

            ' Indexes are looked up after SetGridCol has added the columns and are kept in the
            ' shared fields for later edits and ValidateGrid.
            _iColStartDayID = grdOpenTimes.ColIndex("StartDayID")
            _iColEndDayID = grdOpenTimes.ColIndex("EndDayID")
            _iColStartDayCode = grdOpenTimes.ColIndex("StartDayCode")
            _iColStartTime = grdOpenTimes.ColIndex("StartTime")
            _iColEndTime = grdOpenTimes.ColIndex("EndTime")

            AddHandler CType(grdOpenTimes.MainView, LANTAVIAGrid.XtraDBGridView).CellValueChanged, AddressOf gdvGrid_CellValueChanged

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the shared grid, view and connection and attaches the cell-change handler, but does not
    ''' set the column-index fields, which SetTableStyle alone fills.
    ''' </summary>
    Public Shared Sub InitialiseOpenTimesGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _grdXtraGrid = grdGrid
            _gdvGridView = grdGrid.MainView
            _typConnection = typConnection

            grdGrid.InitialiseGrid("grdOpenTimes", typConnection.dbcConnector, typConnection.chlHandler)
            AddHandler CType(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).CellValueChanged, AddressOf gdvGrid_CellValueChanged

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Responds to an edit in the tracked grid: it commits the open editor, normalises the edited
    ''' day or time cell, and then makes sure a blank row follows the last row. Edits in other
    ''' columns still get the trailing-row check.
    ''' </summary>
    Public Shared Sub gdvGrid_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs)
        Try
            ' The guard stops reentry while this handler writes cells, and stops work when no data
            ' is bound.
            If _bIsLoading Or _grdXtraGrid.DataSource Is Nothing Then Exit Sub
            _bIsLoading = True

            ' Closing the editor commits the typed value, so the cell read in
            ' colValueChangedXtraDBGrid sees it.
            If _gdvGridView.ActiveEditor IsNot Nothing Then _gdvGridView.CloseEditor()

            Dim sColName As String = e.Column.FieldName
            Select Case sColName
                Case "StartDayCode" : colValueChangedXtraDBGrid(e.Column.FieldName)
                Case "StartTime" : colValueChangedXtraDBGrid(e.Column.FieldName)
                Case "EndTime" : colValueChangedXtraDBGrid(e.Column.FieldName)
            End Select

            'next row if this one is good
            AddNewOpenTimeLine(_grdXtraGrid, _typConnection)

            ' The flag is cleared on both the normal path and the error path, so the next edit is
            ' processed.
            _bIsLoading = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            _bIsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Binds the rows returned by GetOpenTimesDataSet to the grid and adds a blank trailing row for
    ''' new entries; DataMember must match the name of the table in that dataset.
    ''' </summary>
    Public Shared Sub SetGrid(ByRef grdOpenTimes As LANTAVIAGrid.XtraDBGrid, ByVal eReferenceType As LANTAVIA.Enums.ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bDefaultOnly As Boolean = False)
        Try
            With grdOpenTimes
                .DataSource = GetOpenTimesDataSet(typConnection, eReferenceType, lReferenceID, bDefaultOnly)
                .DataMember = "Table"

                'autofill to an extra empty row if the last row is not empty
                AddNewOpenTimeLine(grdOpenTimes, typConnection)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one blank row when the bound dataset is empty or when the last row has a day code,
    ''' start time or end time. A blank last row blocks the add, so only one empty row is kept at
    ''' the end.
    ''' </summary>
    Private Shared Sub AddNewOpenTimeLine(ByVal grdOpenTime As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim dtsDataset As DataSet = grdOpenTime.DataSource
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = LANTAVIA.Enums.TrueFalseErrorType.True _
                OrElse (dtsDataset.Tables(0).Rows(dtsDataset.Tables(0).Rows.Count - 1).Item("StartDayCode").ToString <> "" _
                OrElse dtsDataset.Tables(0).Rows(dtsDataset.Tables(0).Rows.Count - 1).Item("StartTime").ToString <> "" _
                OrElse dtsDataset.Tables(0).Rows(dtsDataset.Tables(0).Rows.Count - 1).Item("EndTime").ToString <> "") Then

                Dim row As DataRow = dtsDataset.Tables(0).NewRow

                dtsDataset.Tables(0).Rows.Add(row)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Normalises the cell just edited in the current row. A day code is cut to three characters
    ''' and looked up in DAYOFWEEK; on a match the start and end day IDs are set and the canonical
    ''' code is written back. A time is rewritten as HH:mm. The grid's ReadOnly setting stops all of
    ''' this.
    ''' </summary>
    Private Shared Sub colValueChangedXtraDBGrid(ByVal colName As String)
        Dim lParamID As Long
        Try
            If _grdXtraGrid.ReadOnly Then Exit Sub

            Dim typDayOfWeek As LANTAVIA.Entities.cls_Param
            Dim sColName As String = ""
            Dim sColValue As String = ""
            Dim iRow As Integer
            Dim iCol As Integer
            Dim dteTime As DateTime

            With _grdXtraGrid
                sColName = colName
                iRow = .CurrentRowIndex()
                iCol = .CurrentCell.ColumnNumber
                sColValue = .Item(.CurrentCell).ToString

                If sColName = "StartDayCode" Then
                    ' StartDayID is cleared first, so an unknown code leaves it 0 and ValidateGrid
                    ' later reports the row.
                    _grdXtraGrid.Item(iRow, _iColStartDayID) = 0
                    ' Clearing the day code also clears both times, which leaves the row blank and
                    ' lets AddNewOpenTimeLine treat it as the empty trailing row.
                    If sColValue = "" Then
                        _grdXtraGrid.Item(iRow, _iColStartTime) = ""
                        _grdXtraGrid.Item(iRow, _iColEndTime) = ""
                    Else
                        ' Worked example: "Monday" becomes "Mon" before the lookup, so longer
                        ' entries match three-letter codes.
                        If sColValue.Length > 3 Then
                            sColValue = Microsoft.VisualBasic.Left(sColValue, 3)
                        End If
                        If _typConnection.prmParameters.SearchParamID("DAYOFWEEK", SearchParam_Types.Code, sColValue, lParamID, Nothing) = RecordsFound.True Then
                            typDayOfWeek = _typConnection.prmParameters.GetParamClass("DAYOFWEEK", lParamID)
                            _grdXtraGrid.Item(iRow, _iColStartDayID) = lParamID
                            _grdXtraGrid.Item(iRow, iCol) = typDayOfWeek.Code
                            ' The end day is set to the start day, so the closing time falls on
                            ' the same day unless something else changes it later.
                            _grdXtraGrid.Item(iRow, _iColEndDayID) = lParamID
                        End If
                    End If
                ElseIf sColValue <> "" Then
                    ' Worked example: "9.3" becomes 09:30:00 in TimeToDate and is written back as
                    ' "09:30".
                    dteTime = TimeToDate(_typConnection, sColValue)
                    _grdXtraGrid.Item(iRow, iCol) = Format(dteTime, "HH:mm")
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Parses free-form time text into a DateTime on 1900/01/01, returning 09:00 when parsing
    ''' throws. Dots count as colons; hours are the text before the first separator and minutes the
    ''' text after it, with seconds optional. A single-digit hour is padded in front, while a
    ''' single-digit minute or second has a zero added behind, so "3" means 30.
    ''' </summary>
    Public Shared Function TimeToDate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sTime As String) As DateTime
        TimeToDate = "1900/01/01 09:00:00"
        Try
            Dim sHour As String
            Dim sMins As String
            Dim sSecs As String = ""
            ' Worked example: "9.3" becomes "9:3", the hour "9" is padded to "09", the minute "3"
            ' becomes "30", the seconds default to "00", and the result is 09:30:00.
            sTime = sTime.Replace(".", ":")

            Dim iSepPos As Integer
            If sTime.Contains(":") Then
                iSepPos = sTime.IndexOf(":")
                sHour = sTime.Substring(0, iSepPos)
                If sTime.Length > iSepPos + 1 Then
                    sTime = sTime.Substring(iSepPos + 1)
                Else
                    sTime = "0"
                End If
            Else
                sHour = sTime
                ' Input with no separator is taken as whole hours, so "14" becomes 14:00:00.
                sTime = "0"
            End If

            If sHour.Length = 1 Then
                sHour = "0" & sHour
            End If

            ' This is a text comparison, so it only holds because single-digit hours were padded
            ' first; "25" becomes "00".
            If sHour >= "24" Then sHour = "00"

            If sTime.Contains(":") Then
                iSepPos = sTime.IndexOf(":")
                sMins = sTime.Substring(0, iSepPos)
                If sTime.Length > iSepPos + 1 Then
                    sTime = sTime.Substring(iSepPos + 1)
                Else
                    sTime = "0"
                End If
            Else
                sMins = sTime
                sTime = "0"
            End If

            If sMins.Length = 1 Then
                sMins += "0"
            End If

            sSecs = sTime
            If sSecs.Length = 1 Then
                sSecs = sSecs & "0"
            End If

            ' The assembled text is converted to DateTime here; if it cannot be converted, the
            ' catch block reports it and the 09:00 default stays as the result.
            TimeToDate = "1900/01/01 " & sHour & ":" & sMins & ":" & sSecs
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Checks each row of the bound dataset and stops at the first row that breaks a rule, shows
    ''' its message and focuses the grid. The rules are a day code without a resolved day ID, or a
    ''' resolved day with a blank start or end time. Blank rows pass, and any exception gives False.
    ''' </summary>
    Public Shared Function ValidateGrid(ByVal dtsOpenTimes As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            With dtsOpenTimes
                For iRow As Integer = 0 To .DataSource.Tables(0).Rows.Count - 1
                    ' Val turns an empty cell into 0, so rows never given a day count as having no
                    ' day ID.
                    If Val(_grdXtraGrid.Item(iRow, _iColStartDayID).ToString) = 0 And _grdXtraGrid.Item(iRow, _iColStartDayCode).ToString <> "" Then
                        typConnection.chlHandler.MLMsg_Handler("clsOpenTimes_1", MsgBoxStyle.Exclamation)
                        _grdXtraGrid.Focus()
                        Return False
                    ElseIf Val(_grdXtraGrid.Item(iRow, _iColStartDayID).ToString) <> 0 And _grdXtraGrid.Item(iRow, _iColStartTime).ToString = "" Then
                        typConnection.chlHandler.MLMsg_Handler("clsOpenTimes_2", MsgBoxStyle.Exclamation)
                        _grdXtraGrid.Focus()
                        Return False
                    ElseIf Val(_grdXtraGrid.Item(iRow, _iColStartDayID).ToString) <> 0 And _grdXtraGrid.Item(iRow, _iColEndTime).ToString = "" Then
                        typConnection.chlHandler.MLMsg_Handler("clsOpenTimes_3", MsgBoxStyle.Exclamation)
                        _grdXtraGrid.Focus()
                        Return False
                    End If
                Next
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ValidateGrid = False
    End Function

End Class
