' Loads, saves and checks production line years, which are rows of the MFG_ProductionLineYear
' table that own calendar periods and days. Reads build a SELECT with
' GetSQL_MFG_ProductionLineYear, fetch it through typConnection.dbcConnector and map the rows with
' Populate_MFG_ProductionLineYearList. Writes build SQL text by string concatenation and run it
' either in a transaction per call or, in SaveCalendar, as one batch covering the year, its
' periods and its days. Errors go to typConnection.chlHandler.Err_Handler. When a SQL builder
' fails, it returns an EXEC LogCriticalError statement instead of its normal text.
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports ManageParameters

''' <summary>
''' Holds only Shared functions and no fields, so every call relies solely on its arguments and the
''' passed connection bundle for database access and error reporting.
''' </summary>
Public Class clsMFGProductionLineYear

    ''' <summary>
    ''' Maps the first table of the dataset to entities in row order. An empty dataset gives an
    ''' empty list. A dataset error is reported and also gives an empty list. Only StartDate,
    ''' EndDate and LastUpdated are checked for DBNull. A null in any other column makes the
    ''' assignment throw, and the Catch then reports the error and returns the rows already added.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineYearList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineYear)
        Dim listEntity As New List(Of cls_MFG_ProductionLineYear)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim MFGProductionLineYear As cls_MFG_ProductionLineYear
                        MFGProductionLineYear = New cls_MFG_ProductionLineYear
                        MFGProductionLineYear.ID = drwRow.Item("ID")
                        MFGProductionLineYear.Name = drwRow.Item("Name").ToString
                        ' Unset dates keep the entity's default value instead of failing in CDate.
                        If IsDBNull(drwRow.Item("StartDate")) = False Then
                            MFGProductionLineYear.StartDate = CDate(drwRow.Item("StartDate"))
                        End If
                        If IsDBNull(drwRow.Item("EndDate")) = False Then
                            MFGProductionLineYear.EndDate = CDate(drwRow.Item("EndDate"))
                        End If
                        MFGProductionLineYear.NoOfPeriods = drwRow.Item("NoOfPeriods")
                        MFGProductionLineYear.StatusID = drwRow.Item("StatusID")
                        If IsDBNull(drwRow.Item("LastUpdated")) = False Then
                            MFGProductionLineYear.LastUpdated = CDate(drwRow.Item("LastUpdated"))
                        End If
                        MFGProductionLineYear.ParentYearID = drwRow.Item("ParentYearID")
                        MFGProductionLineYear.ProductionLineID = drwRow.Item("ProductionLineID")
                        MFGProductionLineYear.RevisionNumber = drwRow.Item("RevisionNumber")
                        MFGProductionLineYear.Active = drwRow.Item("Active")
                        listEntity.Add(MFGProductionLineYear)
                    Next
                Case Else
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return listEntity
    End Function

    ''' <summary>
    ''' Saves a year together with its calendar as one SQL batch and returns the result of
    ''' CompleteTransaction, or False if building the batch throws. The old ID is kept only for a
    ''' new revision; otherwise it is zeroed so the deactivation step below is skipped.
    ''' </summary>
    Public Shared Function SaveCalendar(typYear As cls_MFG_ProductionLineYear, typConnection As IConnectionVars) As Boolean
        Dim SaveOk As Boolean = False
        Dim lOldYearID As Long = typYear.ID
        If Not typYear._IsNewRevision Then
            lOldYearID = 0
        End If
        Try

            Dim Param As New cls_Param
            Dim QtyPerDay As Decimal = 0
            Dim StagesPerDay As Decimal = 0

            ' The production line's parameter record supplies the defaults: NumField2 is used as
            ' quantity per day and NumField1 as stages per day.
            Param = clsParam.GetParam(typYear.ProductionLineID, "MFG_PRODUCTION_LINE", typConnection.chlHandler)
            QtyPerDay = Param.NumField2
            StagesPerDay = Param.NumField1

            Dim sSQL As String = ""
            With typYear
                ' New years and new revisions are written as fresh rows. The year insert is
                ' followed by capturing its identity into @GLYearID, and every period and day
                ' insert is given " @GLYearID " so children point at the row just inserted. The
                ' SET must come straight after the year insert, before any child insert, or the
                ' captured identity would belong to a different row.
                If .ID = 0 Or ._IsNewRevision Then
                    sSQL = "DECLARE @GLYearID AS BIGINT " & vbNewLine
                    sSQL &= GetSQL_Insert_MFG_ProductionLineYear(typYear, typConnection) & vbNewLine
                    sSQL &= " SET  @GLYearID  = @@IDENTITY " & vbNewLine & vbNewLine
                    For i = 0 To typYear._Calendar.Length - 1
                        ' A zero period default is replaced with the line's parameter value. This
                        ' writes into the caller's calendar objects, so they still hold the
                        ' filled-in values after the save.
                        If typYear._Calendar(i).DefaultDailyStages = 0 Then
                            typYear._Calendar(i).DefaultDailyStages = StagesPerDay
                        End If
                        If typYear._Calendar(i).DefaultDailyQty = 0 Then
                            typYear._Calendar(i).DefaultDailyQty = QtyPerDay
                        End If
                        sSQL &= clsMFGProductionLineCalendar.GetSQL_Insert_MFG_ProductionLineCalendar(typYear._Calendar(i), typConnection, " @GLYearID ") & vbNewLine
                        ' Every day of every period is inserted in this branch, in array order,
                        ' after its own period.
                        For j = 0 To typYear._Calendar(i)._Day.Length - 1
                            sSQL &= clsMFGProductionLineDay.GetSQL_Insert_MFG_ProductionLineDay(typYear._Calendar(i)._Day(j), typConnection, " @GLYearID ") & vbNewLine
                        Next
                    Next
                Else
                    ' Existing years are updated in place. The statement that moves the following
                    ' year's start date is added right after the year update and relies on
                    ' _EndDate_PreviousValue still holding the end date as it was loaded.
                    sSQL = GetSQL_Update_MFG_ProductionLineYear(typYear, typConnection) & vbNewLine & vbNewLine
                    sSQL &= GetSQL_UpdateNextYearsStartDate(typYear, typConnection) & vbNewLine & vbNewLine
                    For i = 0 To typYear._Calendar.Length - 1
                        If typYear._Calendar(i).DefaultDailyStages = 0 Then
                            typYear._Calendar(i).DefaultDailyStages = StagesPerDay
                        End If
                        If typYear._Calendar(i).DefaultDailyQty = 0 Then
                            typYear._Calendar(i).DefaultDailyQty = QtyPerDay
                        End If
                        ' In this branch _IsNewRevision is always False because the outer test
                        ' sent new revisions elsewhere, so only a period ID of 0 leads to an
                        ' insert. Inserted periods get an empty year reference here. Day rows are
                        ' not written in this branch.
                        If typYear._Calendar(i).ID = 0 Or typYear._IsNewRevision Then
                            sSQL &= clsMFGProductionLineCalendar.GetSQL_Insert_MFG_ProductionLineCalendar(typYear._Calendar(i), typConnection, "") & vbNewLine & vbNewLine
                        Else
                            sSQL &= clsMFGProductionLineCalendar.GetSQL_Update_MFG_ProductionLineCalendar(typYear._Calendar(i), typConnection) & vbNewLine & vbNewLine
                            ' Only the last period, and only when it is updated rather than
                            ' inserted, adds a statement to shift the start of the following
                            ' period.
                            If i = typYear._Calendar.Length - 1 Then
                                sSQL &= clsMFGProductionLineCalendar.GetSQL_UpdateNextPeriodStartDate(typYear._Calendar(i), typConnection) & vbNewLine & vbNewLine
                            End If
                        End If
                    Next
                End If
            End With

            ' lOldYearID is above zero only for a new revision of a year that already had an ID.
            ' The previous row is deactivated in the same batch that creates its replacement, so
            ' both changes go through the one CompleteTransaction call.
            If lOldYearID > 0 And typYear._IsNewRevision Then
                sSQL &= vbNewLine & "UPDATE [MFG_ProductionLineYear] SET Active = 0 WHERE ID = " & lOldYearID
            End If

            SaveOk = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return SaveOk
    End Function
    ''' <summary>
    ''' Returns the ID of an active year on the same production line, other than this one, whose
    ''' range meets the given range, or 0 when none is found or on error. Example with day numbers:
    ''' existing days 1–365 and new days 200–560 give EndDate 365 &gt;= 200 and StartDate 1 &lt;=
    ''' 560, so the existing ID is returned. Only the first row is read and the query has no ORDER
    ''' BY.
    ''' </summary>
    Public Shared Function CheckOverLapID(typYear As cls_MFG_ProductionLineYear, typConnection As IConnectionVars) As Long
        Dim lID As Long = 0
        Try
            Dim dtsTmp As DataSet
            Dim sSQL As String = ""
            sSQL = " SELECT ID FROM [MFG_ProductionLineYear] WHERE Active = 1 AND ProductionLineID = " & typYear.ProductionLineID
            sSQL &= " AND ID <> " & typYear.ID
            sSQL &= " And (StartDate >= " & typConnection.dbcConnector.Date2SQL(typYear.StartDate) & " or EndDate >= " & typConnection.dbcConnector.Date2SQL(typYear.StartDate) & ")"
            sSQL &= " And (StartDate <= " & typConnection.dbcConnector.Date2SQL(typYear.EndDate) & " or EndDate <= " & typConnection.dbcConnector.Date2SQL(typYear.EndDate) & ")"
            ' Both dates are formatted by the connector's Date2SQL, so the comparisons follow the
            ' database's date handling.
            dtsTmp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A non-empty result means at least one row exists, so reading row 0 cannot go
                    ' out of range.
                    lID = CLng(dtsTmp.Tables(0).Rows(0).Item("ID"))
                Case TrueFalseErrorType.True
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return lID
    End Function
    ''' <summary>
    ''' Builds an UPDATE that moves the start of an adjoining year to follow a changed end date. It
    ''' matches active rows of the same line whose StartDate is the day after the previous end date.
    ''' Example: previous end day 365 and new end day 372 move a row starting on day 366 to day 373.
    ''' If no row starts on that day, nothing changes.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNextYearsStartDate(typMFGProductionLineYear As cls_MFG_ProductionLineYear, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFGProductionLineYear
                sSQL = " UPDATE [MFG_ProductionLineYear] "
                sSQL &= " SET "
                sSQL &= " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate.AddDays(1)) & " "
                sSQL &= " WHERE "
                sSQL &= " [StartDate] = " & typConnection.dbcConnector.Date2SQL(._EndDate_PreviousValue.AddDays(1)) & " "
                sSQL &= " AND [ProductionLineID] = " & .ProductionLineID & " AND [Active] = 1 "

            End With
        Catch excError As Exception
            ' The fallback statement keeps the returned text runnable inside a batch and records
            ' which builder failed.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Runs a single year UPDATE in its own transaction and commits only if execution succeeded. A
    ''' failed commit also returns False. Any failure rolls back and is reported with the
    ''' connector's stored error.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineYear(ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            'Begin the transaction...
            typConnection.dbcConnector.BeginTransaction()
            'Execute the Update SQL...
            sSQL = GetSQL_Update_MFG_ProductionLineYear(typMFG_ProductionLineYear, typConnection)
            ' ExecTransaction's Boolean result decides between commit and rollback, so the order
            ' is begin, execute, then commit or roll back.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn Then
                'Commit!!!!
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                'The update failed so rollback 
                'and display an error message...
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Same pattern as the update, for a single year INSERT without its calendar. The new identity
    ''' is not read back, so the passed object keeps its earlier ID.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineYear(ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            'Begin the transaction...
            typConnection.dbcConnector.BeginTransaction()
            'Execute the Insert SQL...
            sSQL = GetSQL_Insert_MFG_ProductionLineYear(typMFG_ProductionLineYear, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn = True Then
                'Commit!!!
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If bReturn = False Then
                'The insert failed so rollback any changes
                'and reset the insert we are can try again, 
                'and display an error message...
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing the connector's stored error after reporting it stops a later check
                ' from picking up this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Builds an INSERT for one year row. The column list and the VALUES list must stay in the same
    ''' order. ID is left out so the database assigns it. LastUpdated is taken from the server's
    ''' getdate() rather than from the object. Numeric fields are concatenated as plain text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineYear(ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typMFG_ProductionLineYear
                sSQL = " INSERT INTO [MFG_ProductionLineYear] "
                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [StartDate] "
                sSQL &= ", [EndDate] "
                sSQL &= ", [NoOfPeriods] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [ParentYearID] "
                sSQL &= ", [ProductionLineID] "
                sSQL &= ", [RevisionNumber] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Str2SQL formats the name as a SQL string literal, and Date2SQL does the same for
                ' dates.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", " & .NoOfPeriods
                sSQL &= ", " & .StatusID
                sSQL &= ", " & "getdate() "
                sSQL &= ", " & .ParentYearID
                sSQL &= ", " & .ProductionLineID
                sSQL &= ", " & .RevisionNumber
                sSQL &= ", " & .Active
                sSQL &= " ) "

            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row with the matching ID. LastUpdated
    ''' again comes from getdate(). Unchanged fields are written back with their current object
    ''' values.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineYear(ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_ProductionLineYear
                sSQL = " UPDATE [MFG_ProductionLineYear] "
                sSQL &= " SET "
                sSQL &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", [NoOfPeriods] = " & .NoOfPeriods
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [LastUpdated] = " & "getdate() "
                sSQL &= ", [ParentYearID] = " & .ParentYearID
                sSQL &= ", [ProductionLineID] = " & .ProductionLineID
                sSQL &= ", [RevisionNumber] = " & .RevisionNumber
                sSQL &= ", [Active] = " & .Active
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only returns the DELETE text for the row with this ID; the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineYear(ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            'Try Get the existing primary 
            'key field data from the 
            'typMFG_ProductionLineYear structure
            '... using type safe code here
            '...(meaning we HAVE to know that the 
            'PrimaryKey field IS a LONG field type!)-
            'Only numeric key field types are allowed 
            'in this function - you cannot delete 
            'using a text key field!- 
            'this is restricted by design!
            sSQL = " DELETE [MFG_ProductionLineYear] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typMFG_ProductionLineYear.ID
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT used by every reader here. sCondition is appended exactly as given, so it
    ''' must begin with a space and its own WHERE or ORDER BY. The selected column names must match
    ''' the ones Populate_MFG_ProductionLineYearList reads.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineYear(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Name] "
            sSQL &= ", [StartDate] "
            sSQL &= ", [EndDate] "
            sSQL &= ", [NoOfPeriods] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [ParentYearID] "
            sSQL &= ", [ProductionLineID] "
            sSQL &= ", [RevisionNumber] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [MFG_ProductionLineYear] "
            sSQL &= sCondition
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Loads one year by ID and then attaches its calendar periods from
    ''' clsMFGProductionLineCalendar. If no year row exists, a blank entity is returned, and the
    ''' calendar lookup still runs with that ID.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineYear(ByVal lYearID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineYear
        Dim oMFG_ProductionLineYear As New cls_MFG_ProductionLineYear
        Try
            oMFG_ProductionLineYear = GetMFG_ProductionLineYear(" WHERE [ID] = " & lYearID, typConnection)
            oMFG_ProductionLineYear._Calendar = clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendar_ByYearID(lYearID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return oMFG_ProductionLineYear
    End Function
    ''' <summary>
    ''' Returns the first mapped row, in whatever order the database returns them, or a new blank
    ''' entity when nothing matches. If an exception occurs before either assignment, the variable
    ''' is still Nothing and that is what is returned.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineYear(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineYear
        Dim oMFG_ProductionLineYear As cls_MFG_ProductionLineYear

        Dim oListMFG_ProductionLineYear As New List(Of cls_MFG_ProductionLineYear)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_ProductionLineYear(typConnection, sSearchClause)
            oListMFG_ProductionLineYear = Populate_MFG_ProductionLineYearList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If oListMFG_ProductionLineYear.Count > 0 Then
                oMFG_ProductionLineYear = oListMFG_ProductionLineYear(0)
                Return oMFG_ProductionLineYear
            Else
                oMFG_ProductionLineYear = New cls_MFG_ProductionLineYear
            End If
        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return oMFG_ProductionLineYear
    End Function
    ''' <summary>
    ''' Returns every matching year. An empty list is returned for no rows, a dataset error or an
    ''' exception.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineYearList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_ProductionLineYear)
        Dim listEntity As New List(Of cls_MFG_ProductionLineYear)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_ProductionLineYear(typConnection, sSearchClause)
            listEntity = Populate_MFG_ProductionLineYearList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return listEntity
    End Function

    ''' <summary>
    ''' Reports whether any year, active or not, already has this name, leaving out the row whose ID
    ''' equals lExceptID. When editing, pass the record's own ID so it does not count as a duplicate
    ''' of itself. A dataset error is reported and returns False.
    ''' </summary>
    Public Shared Function IsExist_MFG_ProductionLineYear(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' sCode goes through Str2SQL, while lExceptID is concatenated as a number.
            sSQL = GetSQL_MFG_ProductionLineYear(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsExist As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExist)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case Else
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True when an active year of the line has at least one active day on or after the
    ''' date with DefaultDailyQty above zero. A calendar whose remaining days all have zero quantity
    ''' therefore counts as not set up. Errors are reported and return False.
    ''' </summary>
    Public Shared Function HasCalendarBeenSetUp(lProductionLineID As Long, dteStartDate As Date, typConnection As IConnectionVars) As Boolean
        ' should jsut return first found line after the selected date (Filter Edate>fromdate to atleast find one for today anyway
        Try
            Dim sSQL As String
            ' need to make sure not a blank week
            sSQL = " SELECT Top 2 MFG_ProductionLineDay.* From MFG_ProductionLineYear "
            sSQL &= " INNER JOIN MFG_ProductionLineDay ON MFG_ProductionLineDay.ProductionLineYearID = MFG_ProductionLineYear.ID "
            sSQL &= " WHERE MFG_ProductionLineYear.Active = " & 1 & " AND MFG_ProductionLineDay.Active = 1 "
            sSQL &= " AND MFG_ProductionLineYear.ProductionLineID = " & lProductionLineID
            sSQL &= " AND MFG_ProductionLineDay.DefaultDailyQty > 0 "
            sSQL &= " AND MFG_ProductionLineDay.DayDate >= " & typConnection.dbcConnector.Date2SQL(dteStartDate)
            sSQL &= " Order By StartDate "

            Dim dtsTmp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


End Class
