' Reads and writes rows of the TMS_TransportPackageAudit table, and reshapes an in-memory grid of
' audit lines into header and detail rows. The GetSQL_ methods build the SQL text, and
' typConnection.dbcConnector executes it. Exceptions are passed to
' typConnection.chlHandler.Err_Handler rather than rethrown, so callers learn of trouble only
' through a False, empty or default return value. Reads go from GetSQL_TMS_TransportPackageAudit
' to GetDataSet to Populate_TMS_TransportPackageAuditList. The Log methods stamp each row with the
' executing assembly's version and resolve action and source IDs through clsParamVar.GetID.
' ProcessSplitRecords drives AddTrackingToItemsTable over one DataSet, folding runs of item lines
' into header rows linked to a second table by HeaderID.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports System.Text

''' <summary>
''' All members are Shared and the class keeps no fields, so each call depends only on its arguments
''' and the connection passed in.
''' </summary>
Public Class clsTransportPackageAudit
    ''' <summary>
    ''' Turns rows of a DataSet into audit objects, one per row in row order. DatasetIsEmpty has
    ''' three outcomes: Error reports the connector's stored exception, True leaves the list empty,
    ''' and False reads the rows. The list is created before the Try, so a caller never receives
    ''' Nothing. If an exception occurs, the objects read up to that point are returned.
    ''' </summary>
    Public Shared Function Populate_TMS_TransportPackageAuditList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_TransportPackageAudit)
        Dim lstTransportPackageAudit As List(Of cls_TMS_TransportPackageAudit)
        Dim typDatasetError As TrueFalseErrorType

        lstTransportPackageAudit = New List(Of cls_TMS_TransportPackageAudit)
        Try
            typDatasetError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typDatasetError <> TrueFalseErrorType.Error Then
                If typDatasetError = TrueFalseErrorType.False Then
                    ' Only Tables(0) is read; any further tables in the DataSet are ignored.
                    For Each drwDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit = New cls_TMS_TransportPackageAudit

                        typTMS_TransportPackageAudit.ID = drwDataRow.Item("ID")
                        typTMS_TransportPackageAudit.TransportPackageID = drwDataRow.Item("TransportPackageID")
                        typTMS_TransportPackageAudit.ActionID = drwDataRow.Item("ActionID")
                        typTMS_TransportPackageAudit.ConsignmentID = drwDataRow.Item("ConsignmentID")
                        typTMS_TransportPackageAudit.CNItemLineID = drwDataRow.Item("CNItemLineID")
                        ' A null DateChanged is skipped, leaving the property at the new object's
                        ' default.
                        If Not IsDBNull(drwDataRow.Item("DateChanged")) Then typTMS_TransportPackageAudit.DateChanged = drwDataRow.Item("DateChanged")
                        typTMS_TransportPackageAudit.UserID = drwDataRow.Item("UserID")
                        typTMS_TransportPackageAudit.DepotID = drwDataRow.Item("DepotID")
                        typTMS_TransportPackageAudit.SourceID = drwDataRow.Item("SourceID")
                        typTMS_TransportPackageAudit.WebUserID = drwDataRow.Item("WebUserID")
                        ' ToString lets a null VersionNumber become text instead of failing the
                        ' cast for this row.
                        typTMS_TransportPackageAudit.VersionNumber = drwDataRow.Item("VersionNumber").ToString
                        lstTransportPackageAudit.Add(typTMS_TransportPackageAudit)
                    Next drwDataRow
                End If
            Else
                ' Reached only when DatasetIsEmpty reported Error, so the exception reported is
                ' the connector's stored one, not one raised in this method.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return lstTransportPackageAudit
    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_TMS_TransportPackageAudit in its own transaction and
    ''' returns True only when both the statement and the commit succeed. The row is matched by ID,
    ''' and DateChanged is overwritten with the server's current time.
    ''' </summary>
    Public Shared Function UpdateTMS_TransportPackageAudit(ByVal typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnExecuted As Boolean = False
        Dim sSQLCmd As String

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQLCmd = GetSQL_Update_TMS_TransportPackageAudit(typTMS_TransportPackageAudit, typConnection)
            blnExecuted = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            ' Commit is attempted only after a successful execute, and its result replaces
            ' blnExecuted, so a failed commit also takes the rollback path below.
            If blnExecuted = True Then
                blnExecuted = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Covers both a failed execute and a failed commit; unlike the insert method, the
            ' connector's stored error is reported here but not cleared.
            If blnExecuted = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch Except As Exception
            ' An exception at any step, BeginTransaction included, still rolls back before the
            ' error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return blnExecuted
    End Function

    ''' <summary>
    ''' Same transaction flow as UpdateTMS_TransportPackageAudit, but with the INSERT text. The
    ''' insert lists no ID column, so the object's ID is neither written nor filled in afterwards.
    ''' </summary>
    Public Shared Function InsertTMS_TransportPackageAudit(ByVal typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnExecuted As Boolean = False
        Dim sSQLCmd As String

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQLCmd = GetSQL_Insert_TMS_TransportPackageAudit(typTMS_TransportPackageAudit, typConnection)
            blnExecuted = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            If blnExecuted = True Then
                blnExecuted = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnExecuted = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Except As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return blnExecuted
    End Function

    ''' <summary>
    ''' Writes one audit row for a single package event by a direct ExecSQL, without the
    ''' BeginTransaction and Commit wrapping used by InsertTMS_TransportPackageAudit. It returns
    ''' ExecSQL's result, or False after reporting an exception. lWebUserId is written as 0 unless
    ''' the caller passes one.
    ''' </summary>
    Public Shared Function LogAuditAction(lPackageID As Long, eSource As ePackageAuditSource, eAction As ePackageAuditAction, lConsignmentID As Long, lCNItemLineID As Long, lDepotID As Long, typConnection As IConnectionVars, Optional lWebUserId As Long = 0) As Boolean
        Try
            Dim typTMS_TransportPackageAudit As New cls_TMS_TransportPackageAudit
            Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim sVersion As String = $"{assemblyVersion.Major}.{assemblyVersion.Minor.ToString("00")}.{assemblyVersion.Build.ToString("000")}"
            typTMS_TransportPackageAudit.TransportPackageID = lPackageID
            ' The enum's integer value is looked up under the PACKAGE_AUDIT_ACTION key, and the
            ' NumField1 result becomes ActionID. SourceID is resolved the same way under
            ' PACKAGE_AUDIT_SOURCE.
            typTMS_TransportPackageAudit.ActionID = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_ACTION", CInt(eAction), ReturnTypes.NumField1, False)
            typTMS_TransportPackageAudit.SourceID = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_SOURCE", CInt(eSource), ReturnTypes.NumField1, False)
            typTMS_TransportPackageAudit.ConsignmentID = lConsignmentID
            typTMS_TransportPackageAudit.CNItemLineID = lCNItemLineID
            ' This value never reaches the table: the insert text writes GetDate(), so the stored
            ' time comes from the database server's clock.
            typTMS_TransportPackageAudit.DateChanged = Now()
            typTMS_TransportPackageAudit.DepotID = lDepotID
            ' UserID is taken from the connection's handler rather than from a parameter.
            typTMS_TransportPackageAudit.UserID = typConnection.chlHandler.UserID
            typTMS_TransportPackageAudit.WebUserID = lWebUserId
            typTMS_TransportPackageAudit.VersionNumber = sVersion

            Dim strSQL As String = GetSQL_Insert_TMS_TransportPackageAudit(typTMS_TransportPackageAudit, typConnection)
            Return typConnection.dbcConnector.ExecSQL(strSQL)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one audit row for each TMS_ConsignmentPlanning row whose ID is in lstPlanningIDs, all
    ''' in a single INSERT ... SELECT. ConsignmentID and CNItemLineID come from each planning row.
    ''' IDs that match no planning row produce no audit row, and WebUserID is always 0.
    ''' </summary>
    Public Shared Function LogAddConsignAuditAction(lPackageID As Long, eSource As ePackageAuditSource, lstPlanningIDs As List(Of Long), lDepotID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sbSQL As New StringBuilder
            Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim sVersion As String = $"{assemblyVersion.Major}.{assemblyVersion.Minor.ToString("00")}.{assemblyVersion.Build.ToString("000")}"
            ' A literal 2 is passed as the action value here instead of an enum member; both
            ' remove methods pass 3.
            Dim lActionID As Long = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_ACTION", 2, ReturnTypes.NumField1, False)
            Dim lSourceID As Long = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_SOURCE", CInt(eSource), ReturnTypes.NumField1, False)

            sbSQL.AppendLine("INSERT INTO TMS_TransportPackageAudit")
            sbSQL.AppendLine(" ( ")
            sbSQL.AppendLine("  [TransportPackageID] ")
            sbSQL.AppendLine(", [ActionID] ")
            sbSQL.AppendLine(", [ConsignmentID] ")
            sbSQL.AppendLine(", [CNItemLineID] ")
            sbSQL.AppendLine(", [DateChanged] ")
            sbSQL.AppendLine(", [UserID] ")
            sbSQL.AppendLine(", [DepotID] ")
            sbSQL.AppendLine(", [SourceID] ")
            sbSQL.AppendLine(", [WebUserID] ")
            sbSQL.AppendLine(", [VersionNumber] ")
            sbSQL.AppendLine(" ) ")
            sbSQL.AppendLine(" SELECT")
            sbSQL.AppendLine($" {lPackageID} AS TransportPackageID")
            sbSQL.AppendLine($", {lActionID} AS ActionID")
            sbSQL.AppendLine($", TMS_ConsignmentPlanning.ConsignmentID")
            sbSQL.AppendLine($", TMS_ConsignmentPlanning.CNItemLineID")
            ' GetDate() is evaluated by the server once for the statement, so every row it inserts
            ' gets the same time.
            sbSQL.AppendLine($", GetDate() AS DateChanged")
            sbSQL.AppendLine($", {typConnection.chlHandler.UserID} AS UserID")
            sbSQL.AppendLine($", {lDepotID} AS DepotID")
            sbSQL.AppendLine($", {lSourceID} AS SourceID")
            sbSQL.AppendLine($", 0 AS WebUserID ")
            ' The version is the only text column and goes through Str2SQL; the numeric values are
            ' inserted as plain digits.
            sbSQL.AppendLine($", {typConnection.dbcConnector.Str2SQL(sVersion)} AS VersionNumber")
            sbSQL.AppendLine(" FROM TMS_ConsignmentPlanning")
            ' String.Join writes the IDs as a comma list; {5, 9, 12} becomes WHERE ID IN (5,9,12).
            sbSQL.AppendLine($" WHERE ID IN ({String.Join(",", lstPlanningIDs)})")
            Return typConnection.dbcConnector.ExecSQL(sbSQL.ToString)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works like LogAddConsignAuditAction, but consignment and item line come from the
    ''' TMS_TransportPackageLine rows whose IDs are listed, and lWebUserID is written. The SELECT
    ''' reads those lines, so this must run while they still exist; after they are gone it inserts
    ''' nothing.
    ''' </summary>
    Public Shared Function LogRemoveConsignAuditAction(lPackageID As Long, eSource As ePackageAuditSource, lstPlanningLineIDs As List(Of Long), lDepotID As Long, typConnection As IConnectionVars, Optional lWebUserID As Long = 0) As Boolean
        Try
            Dim sbSQL As New StringBuilder
            Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim sVersion As String = $"{assemblyVersion.Major}.{assemblyVersion.Minor.ToString("00")}.{assemblyVersion.Build.ToString("000")}"
            Dim lActionID As Long = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_ACTION", 3, ReturnTypes.NumField1, False)
            Dim lSourceID As Long = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_SOURCE", CInt(eSource), ReturnTypes.NumField1, False)

            sbSQL.AppendLine("INSERT INTO TMS_TransportPackageAudit")
            sbSQL.AppendLine(" ( ")
            sbSQL.AppendLine("  [TransportPackageID] ")
            sbSQL.AppendLine(", [ActionID] ")
            sbSQL.AppendLine(", [ConsignmentID] ")
            sbSQL.AppendLine(", [CNItemLineID] ")
            sbSQL.AppendLine(", [DateChanged] ")
            sbSQL.AppendLine(", [UserID] ")
            sbSQL.AppendLine(", [DepotID] ")
            sbSQL.AppendLine(", [SourceID] ")
            sbSQL.AppendLine(", [WebUserID] ")
            sbSQL.AppendLine(", [VersionNumber] ")
            sbSQL.AppendLine(" ) ")
            sbSQL.AppendLine(" SELECT")
            sbSQL.AppendLine($" {lPackageID} AS TransportPackageID")
            sbSQL.AppendLine($", {lActionID} AS ActionID")
            sbSQL.AppendLine($", TMS_TransportPackageLine.ConsignmentID")
            sbSQL.AppendLine($", TMS_TransportPackageLine.CNItemLineID")
            sbSQL.AppendLine($", GetDate() AS DateChanged")
            sbSQL.AppendLine($", {typConnection.chlHandler.UserID} AS UserID")
            sbSQL.AppendLine($", {lDepotID} AS DepotID")
            sbSQL.AppendLine($", {lSourceID} AS SourceID")
            sbSQL.AppendLine($", {lWebUserID} AS WebUserID ")
            sbSQL.AppendLine($", {typConnection.dbcConnector.Str2SQL(sVersion)} AS VersionNumber")
            sbSQL.AppendLine(" FROM TMS_TransportPackageLine")
            ' The IDs are matched against TMS_TransportPackageLine.ID; {21, 22} gives WHERE ID IN
            ' (21,22).
            sbSQL.AppendLine($" WHERE ID IN ({String.Join(",", lstPlanningLineIDs)})")
            Return typConnection.dbcConnector.ExecSQL(sbSQL.ToString)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Logs the same action value as LogRemoveConsignAuditAction for every line currently in the
    ''' package, selecting by TransportPackageID instead of a list of IDs. It takes the concrete
    ''' clsConnectionVars rather than the IConnectionVars used elsewhere, so callers must pass that
    ''' type. Like the other remove method, it has to run before the package's lines are deleted.
    ''' </summary>
    Public Shared Function LogRemoveAllConsignsAuditAction(lPackageID As Long, eSource As ePackageAuditSource, lDepotID As Long, typConnection As clsConnectionVars, Optional lWebUserID As Long = 0) As Boolean
        Try
            Dim sbSQL As New StringBuilder
            Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim sVersion As String = $"{assemblyVersion.Major}.{assemblyVersion.Minor.ToString("00")}.{assemblyVersion.Build.ToString("000")}"
            Dim lActionID As Long = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_ACTION", 3, ReturnTypes.NumField1, False)
            Dim lSourceID As Long = clsParamVar.GetID(typConnection, "PACKAGE_AUDIT_SOURCE", CInt(eSource), ReturnTypes.NumField1, False)

            sbSQL.AppendLine("INSERT INTO TMS_TransportPackageAudit")
            sbSQL.AppendLine(" ( ")
            sbSQL.AppendLine("  [TransportPackageID] ")
            sbSQL.AppendLine(", [ActionID] ")
            sbSQL.AppendLine(", [ConsignmentID] ")
            sbSQL.AppendLine(", [CNItemLineID] ")
            sbSQL.AppendLine(", [DateChanged] ")
            sbSQL.AppendLine(", [UserID] ")
            sbSQL.AppendLine(", [DepotID] ")
            sbSQL.AppendLine(", [SourceID] ")
            sbSQL.AppendLine(", [WebUserID] ")
            sbSQL.AppendLine(", [VersionNumber] ")
            sbSQL.AppendLine(" ) ")
            sbSQL.AppendLine(" SELECT")
            sbSQL.AppendLine($" {lPackageID} AS TransportPackageID")
            sbSQL.AppendLine($", {lActionID} AS ActionID")
            sbSQL.AppendLine($", TMS_TransportPackageLine.ConsignmentID")
            sbSQL.AppendLine($", TMS_TransportPackageLine.CNItemLineID")
            sbSQL.AppendLine($", GetDate() AS DateChanged")
            sbSQL.AppendLine($", {typConnection.chlHandler.UserID} AS UserID")
            sbSQL.AppendLine($", {lDepotID} AS DepotID")
            sbSQL.AppendLine($", {lSourceID} AS SourceID")
            sbSQL.AppendLine($", {lWebUserID} AS WebUserID ")
            sbSQL.AppendLine($", {typConnection.dbcConnector.Str2SQL(sVersion)} AS VersionNumber")
            sbSQL.AppendLine(" FROM TMS_TransportPackageLine")
            ' lPackageID supplies both the TransportPackageID value and this filter, so every row
            ' written belongs to the package whose lines were read.
            sbSQL.AppendLine($" WHERE TransportPackageID = {lPackageID}")
            Return typConnection.dbcConnector.ExecSQL(sbSQL.ToString)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row INSERT from the object's properties. ID is left out, and DateChanged is
    ''' always GetDate(), so the object's own DateChanged is ignored. Numeric properties are
    ''' concatenated as plain digits; only VersionNumber is quoted through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TransportPackageAudit(ByVal typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_TransportPackageAudit
                strSQL = " INSERT INTO [TMS_TransportPackageAudit] "
                strSQL &= " ( "
                strSQL &= "  [TransportPackageID] "
                strSQL &= ", [ActionID] "
                strSQL &= ", [ConsignmentID] "
                strSQL &= ", [CNItemLineID] "
                strSQL &= ", [DateChanged] "
                strSQL &= ", [UserID] "
                strSQL &= ", [DepotID] "
                strSQL &= ", [SourceID] "
                strSQL &= ", [WebUserID] "
                strSQL &= ", [VersionNumber] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .TransportPackageID
                strSQL &= ", " & .ActionID
                strSQL &= ", " & .ConsignmentID
                strSQL &= ", " & .CNItemLineID
                strSQL &= ", GetDate() "
                strSQL &= ", " & .UserID
                strSQL &= ", " & .DepotID
                strSQL &= ", " & .SourceID
                strSQL &= ", " & .WebUserID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VersionNumber)
                strSQL &= " ) "
            End With
        Catch Except As Exception
            ' On failure the caller still gets runnable text: a call to the LogCriticalError
            ' procedure carrying this method's name, in place of the INSERT. The other builders
            ' below fall back in the same way.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Sets every column except ID from the object and matches the row by the object's ID, so ID 42
    ''' gives WHERE [ID] = 42. DateChanged is replaced with the server's current time rather than
    ''' the object's value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TransportPackageAudit(ByVal typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_TransportPackageAudit
                strSQL = " UPDATE [TMS_TransportPackageAudit] "
                strSQL &= " SET "
                strSQL &= " [TransportPackageID] = " & .TransportPackageID
                strSQL &= ", [ActionID] = " & .ActionID
                strSQL &= ", [ConsignmentID] = " & .ConsignmentID
                strSQL &= ", [CNItemLineID] = " & .CNItemLineID
                strSQL &= ", [DateChanged] = GetDate() "
                strSQL &= ", [UserID] = " & .UserID
                strSQL &= ", [DepotID] = " & .DepotID
                strSQL &= ", [SourceID] = " & .SourceID
                strSQL &= ", [WebUserID] = " & .WebUserID
                strSQL &= ", [VersionNumber] = " & typConnection.dbcConnector.Str2SQL(.VersionNumber)
                strSQL &= " WHERE "
                strSQL &= " [ID] = " & .ID
            End With
        Catch Except As Exception
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; no method in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TransportPackageAudit(ByVal typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String

        Try
            strSQL = " DELETE [TMS_TransportPackageAudit] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typTMS_TransportPackageAudit.ID
        Catch Except As Exception
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns a SELECT of all audit columns with sCondition appended as is. The condition must
    ''' therefore start with a space and its own keyword, as in " WHERE [TransportPackageID] = 7" or
    ''' an ORDER BY clause. With the default empty string, every row in the table is selected.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TransportPackageAudit(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [TransportPackageID] "
            strSQL = strSQL & ", [ActionID] "
            strSQL = strSQL & ", [ConsignmentID] "
            strSQL = strSQL & ", [CNItemLineID] "
            strSQL = strSQL & ", [DateChanged] "
            strSQL = strSQL & ", [UserID] "
            strSQL = strSQL & ", [DepotID] "
            strSQL = strSQL & ", [SourceID] "
            strSQL = strSQL & ", [WebUserID] "
            strSQL = strSQL & ", [VersionNumber] "
            strSQL = strSQL & " FROM [TMS_TransportPackageAudit] "
            strSQL = strSQL & sCondition
        Catch Except As Exception
            ' With the fallback text, a caller passing this to GetDataSet runs the procedure
            ' instead of a SELECT.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Loads one audit row by ID by building the WHERE clause and calling the String overload,
    ''' which VB picks because the clause is a String rather than a Long. ID 42 gives the clause "
    ''' WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetTMS_TransportPackageAudit(ByVal lTMS_TransportPackageAuditID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_TransportPackageAudit
        Dim typTMS_TransportPackageAudit As New cls_TMS_TransportPackageAudit

        Try
            typTMS_TransportPackageAudit = GetTMS_TransportPackageAudit(" WHERE [ID] = " & lTMS_TransportPackageAuditID, typConnection)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return typTMS_TransportPackageAudit
    End Function

    ''' <summary>
    ''' Returns the first row the clause matches, or a new default object when nothing matches.
    ''' Without an ORDER BY in the clause, the database decides which matching row comes first.
    ''' </summary>
    Public Shared Function GetTMS_TransportPackageAudit(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_TransportPackageAudit
        Dim sSQLString As String
        Dim lstTransportPackageAudit As List(Of cls_TMS_TransportPackageAudit)
        Dim typTMS_TransportPackageAudit As cls_TMS_TransportPackageAudit

        Try
            sSQLString = GetSQL_TMS_TransportPackageAudit(typConnection, sSearchClause)
            lstTransportPackageAudit = Populate_TMS_TransportPackageAuditList(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)
            If lstTransportPackageAudit.Count > 0 Then
                typTMS_TransportPackageAudit = lstTransportPackageAudit.Item(0)
            Else
                typTMS_TransportPackageAudit = New cls_TMS_TransportPackageAudit
            End If
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
        Return typTMS_TransportPackageAudit
    End Function

    ''' <summary>
    ''' Returns every matching row; the list is created up front, so a failed query still yields an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetTMS_TransportPackageAuditList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_TransportPackageAudit)
        Dim sSQLString As String
        Dim lstTransportPackageAudit As List(Of cls_TMS_TransportPackageAudit)

        lstTransportPackageAudit = New List(Of cls_TMS_TransportPackageAudit)

        Try
            sSQLString = GetSQL_TMS_TransportPackageAudit(typConnection, sSearchClause)
            lstTransportPackageAudit = Populate_TMS_TransportPackageAuditList(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try

        Return lstTransportPackageAudit
    End Function
    ''' <summary>
    ''' Regroups the item lines in dtvLines into header rows with detail rows under them.
    ''' Consecutive item rows (CNItemLineID &gt; 0, in the view's current order) that share ActionID
    ''' and ConsignmentID are copied into a second table with a common HeaderID. Their quantities
    ''' are summed into the first row of the run, and the other rows are deleted from dtvLines. A
    ''' DataRelation named sRelationName then links headers to details by HeaderID. On a repeat call
    ''' the earlier detail table and first relation are removed before rebuilding.
    ''' </summary>
    Public Shared Sub ProcessSplitRecords(ByVal dtvLines As DataView, ByVal sRelationName As String, ByVal typConnection As IConnectionVars)
        Try
            'Set up the local header and items rowsets.
            If Not dtvLines.Table.Columns.Contains("HeaderID") Then dtvLines.Table.Columns.Add(New DataColumn("HeaderID", GetType(Long)))
            ' Clone copies columns but no rows, so the detail table shares the lines table's
            ' schema, including the HeaderID column added just above.
            Dim dtbSections As DataTable = dtvLines.Table.Clone
            dtbSections.TableName = "grdTransportPackageAuditItems"
            ' A second table is treated as the detail table of an earlier run. Its relation is
            ' removed first, because a table cannot be removed while a relation still refers to
            ' it. Afterwards the new detail table is expected at index 1, which is where
            ' AddTrackingToItemsTable looks for it.
            If dtvLines.Table.DataSet.Tables.Count > 1 Then
                If dtvLines.Table.DataSet.Relations.Count > 0 Then
                    dtvLines.Table.DataSet.Relations.RemoveAt(0)
                End If
                dtvLines.Table.DataSet.Tables.RemoveAt(1)
            End If
            dtvLines.Table.DataSet.Tables.Add(dtbSections)
            ' Deleted is added after the clone, so on a first run the detail table lacks it and
            ' gets its own Deleted column below.
            If Not dtvLines.Table.Columns.Contains("Deleted") Then dtvLines.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            dtvLines.Table.AcceptChanges()
            If Not dtbSections.Columns.Contains("Deleted") Then dtbSections.Columns.Add(New DataColumn("Deleted", GetType(Integer)))

            'Summarise the items records into the header records.
            Dim iCount As Integer = 0
            ' lHeaderID is passed ByRef and incremented inside each call, so successive groups get
            ' HeaderIDs 1, 2, 3 and so on.
            Dim lHeaderID As Long = 0
            Dim blnAnyDeletedLines As Boolean
            ' The filter uses CNItemLineID rather than Deleted, so rows marked during the loop
            ' stay in the view, and iCount keeps matching the view position that
            ' AddTrackingToItemsTable indexes from.
            dtvLines.RowFilter = "CNItemLineID > 0 "
            For Each drvSource As DataRowView In dtvLines
                ' A null Deleted gives "" and Val returns 0, so unmarked rows start a new group.
                ' Rows absorbed by an earlier group hold YesNoType.Yes and are skipped, which
                ' relies on that value not being 0. For example, if rows A, B and C share ActionID
                ' and ConsignmentID and D differs, A starts a group that absorbs B and C, and D
                ' starts the next.
                If Val(drvSource.Item("Deleted").ToString) = 0 Then
                    ' Becomes True once any group is formed, and only then is the relation added
                    ' at the end.
                    blnAnyDeletedLines = True
                    AddTrackingToItemsTable(drvSource, dtvLines, iCount, lHeaderID, typConnection)
                End If
                iCount += 1
            Next drvSource

            'Delete the original item records from the local items and header records.
            dtvLines.Table.AcceptChanges()
            ' Only rows still marked Yes are removed. Each group's first row was reset to No, and
            ' rows whose Deleted is null do not match the filter, so non-item rows survive.
            Dim drwDelete() As DataRow = dtvLines.Table.Select("Deleted = " & YesNoType.Yes)
            For iCount2 As Integer = 0 To drwDelete.Length - 1
                drwDelete(iCount2).Delete()
            Next iCount2
            ' After Delete, AcceptChanges takes the rows out of the table, so the view no longer
            ' lists them.
            dtvLines.Table.AcceptChanges()
            dtvLines.RowFilter = ""

            ' Every remaining row, headers included, gets CNItemLineID 0, so a header no longer
            ' points at the single item line it started from; the per-line values survive only in
            ' the detail table.
            For Each drvLine As DataRowView In dtvLines
                drvLine.Item("CNItemLineID") = 0
            Next drvLine

            If blnAnyDeletedLines = True Then
                ' The final False creates no unique or foreign-key constraints, so null or
                ' repeated HeaderID values in the lines table do not throw.
                dtvLines.Table.DataSet.Relations.Add(sRelationName, dtvLines.Table.Columns("HeaderID"), dtbSections.Columns("HeaderID"), False)
            End If
        Catch Except As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Forms one group starting at view position iStartingPos. It walks forward while ActionID and
    ''' ConsignmentID match rowSource, copies each matching row (rowSource included) into the detail
    ''' table with a new HeaderID, marks each one Deleted, and adds the other rows' quantities onto
    ''' rowSource. rowSource is then unmarked and given the group's HeaderID, depot, date and
    ''' available-versus-total text.
    ''' </summary>
    Private Shared Sub AddTrackingToItemsTable(ByVal rowSource As DataRowView, ByVal dtvLines As DataView, ByVal iStartingPos As Integer, ByRef lMaxHeaderID As Long, ByVal typConnection As IConnectionVars)
        Try
            Dim rowSummarise As DataRowView
            Dim drwTarget As DataRow
            Dim iCount As Integer
            Dim lActionID As Long
            Dim lConsignmentID As Long
            Dim lCurrentConsignmentID As Long
            Dim lDepotID As Long
            Dim sCode As String
            Dim sName As String
            Dim dLastUpdated As Date

            'Initialise outer loop variables.
            sCode = ""
            sName = ""

            'Track and set the outer loop Header ID
            lMaxHeaderID += 1

            'Set up any null values in the source data.
            If IsDBNull(rowSource.Item("Items")) Then
                ' Nulls in rowSource's quantity columns become 0 so the += additions below have a
                ' number to add to; PalletSpaces is handled only when the table has that column.
                rowSource.Item("Items") = 0
            End If
            If IsDBNull(rowSource.Item("Pallets")) Then
                rowSource.Item("Pallets") = 0
            End If
            If rowSource.Row.Table.Columns.Contains("PalletSpaces") Then If IsDBNull(rowSource.Item("PalletSpaces")) Then rowSource.Item("PalletSpaces") = 0
            If IsDBNull(rowSource.Item("Weight")) Then
                rowSource.Item("Weight") = 0
            End If
            If IsDBNull(rowSource.Item("Cubic")) Then
                rowSource.Item("Cubic") = 0
            End If

            'Store values that need to be cross-examined from within the inner loop.
            lActionID = rowSource.Item("ActionID")
            ' These two values define the group; a row with a null ConsignmentID is compared as 0
            ' below.
            lConsignmentID = rowSource.Item("ConsignmentID")

            ' The loop starts at rowSource's own position, so rowSource is the first row copied to
            ' the detail table, keeping its original single-line quantities from before any
            ' additions.
            For iCount = iStartingPos To dtvLines.Count - 1
                rowSummarise = dtvLines.Item(iCount)

                'Track earliest update date.
                If dLastUpdated.Year = 1 OrElse rowSummarise.Item("DateChanged") > dLastUpdated Then
                    dLastUpdated = rowSummarise.Item("DateChanged")
                End If

                'Get the current consignment ID, if defined.
                lCurrentConsignmentID = 0
                If Not IsDBNull(rowSummarise("ConsignmentID")) Then lCurrentConsignmentID = rowSummarise("ConsignmentID")

                'If the current audit action changed then exit the summarise process.
                If Not CLng(rowSummarise.Item("ActionID")) = lActionID Or Not lCurrentConsignmentID = lConsignmentID Then
                    Exit For
                End If

                ' ImportRow appends a copy of the row's values to the detail table at index 1; the
                ' copy is the last row, so it is fetched by Count - 1 to set its HeaderID.
                dtvLines.Table.DataSet.Tables(1).ImportRow(rowSummarise.Row)
                drwTarget = dtvLines.Table.DataSet.Tables(1).Rows(dtvLines.Table.DataSet.Tables(1).Rows.Count - 1)
                drwTarget.Item("HeaderID") = lMaxHeaderID

                ' rowSource is also marked on the first pass and is reset to No after the loop.
                rowSummarise.Item("Deleted") = YesNoType.Yes 'Mark for deletion from the local table.
                ' rowSource's own quantities are already in its totals, so only the other rows are
                ' added; Items of 2, 3 and 1 across a group leave rowSource with Items 6.
                If rowSummarise.Item("ID") <> rowSource.Item("ID") Then
                    'Add the import line quantity to the outer loop row ready for import.
                    If Not IsDBNull(drwTarget.Item("Items")) Then
                        rowSource.Item("Items") += drwTarget.Item("Items")
                    End If
                    If Not IsDBNull(drwTarget.Item("Pallets")) Then
                        rowSource.Item("Pallets") += drwTarget.Item("Pallets")
                    End If
                    If rowSource.Row.Table.Columns.Contains("PalletSpaces") Then If Not IsDBNull(drwTarget.Item("PalletSpaces")) Then rowSource.Item("PalletSpaces") += drwTarget.Item("PalletSpaces")
                    If Not IsDBNull(drwTarget.Item("Weight")) Then
                        rowSource.Item("Weight") += drwTarget.Item("Weight")
                    End If
                    If Not IsDBNull(drwTarget.Item("Cubic")) Then
                        rowSource.Item("Cubic") += drwTarget.Item("Cubic")
                    End If
                End If

                'Check if depot changes were made.
                If lDepotID = 0 Then
                    ' The first row with a non-zero DepotID sets the depot, code and name. A later
                    ' row with another DepotID sets lDepotID to -1 and blanks the code and name. A
                    ' zero DepotID on a row leaves lDepotID at 0, so the next row sets it.
                    lDepotID = rowSummarise.Item("DepotID")
                    If dtvLines.Table.Columns.Contains("DepotCode") Then
                        sCode = rowSummarise.Item("DepotCode").ToString
                    End If
                    If dtvLines.Table.Columns.Contains("DepotName") Then
                        sName = rowSummarise.Item("DepotName").ToString
                    End If
                ElseIf lDepotID <> rowSummarise.Item("DepotID") Then
                    lDepotID = -1
                    sCode = ""
                    sName = ""
                End If
            Next iCount

            rowSource.Item("Deleted") = YesNoType.No 'Stop the header record being deleted.
            rowSource.Item("HeaderID") = lMaxHeaderID 'Update the summarise row's HeaderID.
            If rowSource.Row.Table.Columns.Contains("DepotCode") Then
                rowSource.Item("DepotCode") = sCode
            End If
            If dtvLines.Table.Columns.Contains("DepotName") Then
                rowSource.Item("DepotName") = sName
            End If
            ' rowSource takes the latest DateChanged found in the loop.
            rowSource.Item("DateChanged") = dLastUpdated

            'Update the total ITEMS+PALLETS vs available ITEMS+PALLETS.
            If rowSource.DataView.Table.Columns.Contains("ItemsAvailVsTotal") AndAlso Val(rowSource.Item("ConsignmentID").ToString) > 0 Then
                ' Written as text in the form used/total; Items 6, Pallets 2, TotalItems 10 and
                ' TotalPallets 4 give "8/14". This happens only for a positive ConsignmentID and
                ' when the column exists.
                rowSource.Item("ItemsAvailVsTotal") = CDbl(rowSource.Item("Items") + rowSource.Item("Pallets")) &
                                                      "/" &
                                                      (CDbl(rowSource.Item("TotalItems")) + CDbl(rowSource.Item("TotalPallets")))
            End If
        Catch Except As Exception
            ' The exception is reported and swallowed, so ProcessSplitRecords carries on with the
            ' next row of the view.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Except, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
