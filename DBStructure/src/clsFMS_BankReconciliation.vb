' Maps rows of the FMS_BankReconciliation table to cls_FMS_BankReconciliation objects and back by
' building T-SQL as strings and running it through the connection's dbcConnector. Reads go through
' GetFMS_BankReconciliation or Get_FMS_BankReconciliationLastestForAccount: each builds a SELECT,
' fetches a DataSet and hands it to Populate_FMS_BankReconciliation. Writes go through
' UpdateFMS_BankReconciliation or InsertFMS_BankReconciliation, which call the matching GetSQL
' builder and then ExecSQL. The remaining GetSQL functions only return text, for callers that run
' it themselves or join it into a larger batch. Every method catches its own exceptions and
' reports them through typConnection.chlHandler.Err_Handler, and none rethrows, so on failure
' callers get a default result: empty text, False or a new unfilled object.
Option Strict On

Imports System.Globalization
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Holds only Shared functions and no state of its own; each call receives the IConnectionVars that
''' supplies the database connector, the error handler and the current user ID.
''' </summary>
Public Class clsFMS_BankReconciliation

    ''===================================================================================================================================
    ''   FMS_BankReconciliation
    ''===================================================================================================================================

    Public Shared Function Populate_FMS_BankReconciliation(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_BankReconciliation
        ' Created first so that a new, unfilled object is returned when the dataset is empty, when
        ' the connector reports an error, or when a conversion below throws part way through.
        Dim typFMS_BankReconciliation As New cls_FMS_BankReconciliation

        Try
            Dim eValue As TrueFalseErrorType
            ' DatasetIsEmpty gives a three-way answer: False means there are rows to read, True
            ' means there are none and the default object comes back without any report, and Error
            ' sends the connector's stored exception to the handler.
            eValue = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eValue <> TrueFalseErrorType.Error Then
                If eValue = TrueFalseErrorType.False Then
                    ' Only the row at lRow of the first table is read, and callers that pass no
                    ' index get row 0. CInt overflows for an index beyond Int32 range, and that
                    ' exception lands in the Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typFMS_BankReconciliation.ID = CLng(.Item("ID"))
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing.
                        typFMS_BankReconciliation.FolioNo = .Item("FolioNo").ToString
                        typFMS_BankReconciliation.ReconciliationNo = .Item("ReconciliationNo").ToString
                        typFMS_BankReconciliation.StatementNo = .Item("StatementNo").ToString
                        ' Only the four date columns are checked for DBNull and are otherwise left
                        ' at their default. The numeric columns are converted directly, so a NULL
                        ' in any of them makes CLng or CDbl throw, and the object comes back
                        ' filled only up to that column.
                        If Not IsDBNull(.Item("StatementDate")) Then
                            typFMS_BankReconciliation.StatementDate = CDate(.Item("StatementDate"))
                        End If
                        typFMS_BankReconciliation.OpeningBalance = CDbl(.Item("OpeningBalance"))
                        typFMS_BankReconciliation.ClosingBalance = CDbl(.Item("ClosingBalance"))
                        typFMS_BankReconciliation.BankAccountID = CLng(.Item("BankAccountID"))
                        If Not IsDBNull(.Item("CreatedDate")) Then
                            typFMS_BankReconciliation.CreatedDate = CDate(.Item("CreatedDate"))
                        End If
                        typFMS_BankReconciliation.CreatedByUserID = CLng(.Item("CreatedByUserID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFMS_BankReconciliation.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typFMS_BankReconciliation.LastUpdatedByUserID = CLng(.Item("LastUpdatedByUserID"))
                        typFMS_BankReconciliation.StatusID = CLng(.Item("StatusID"))
                        If Not IsDBNull(.Item("OpeningDate")) Then
                            typFMS_BankReconciliation.OpeningDate = CDate(.Item("OpeningDate"))
                        End If
                        typFMS_BankReconciliation.BankDeposits = CDbl(.Item("BankDeposits"))
                        typFMS_BankReconciliation.BankWithdrawals = CDbl(.Item("BankWithdrawals"))
                        typFMS_BankReconciliation.GLAccountID = CLng(.Item("GLAccountID"))
                    End With
                End If
            Else
                ' Here Error means the emptiness check itself failed, so the connector's stored
                ' exception is reported instead of a new one.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_BankReconciliation
    End Function

    Public Shared Function UpdateFMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As IConnectionVars) As Boolean
        ' Assigning to the function name sets the value returned when control leaves the Try,
        ' including after an exception has been reported.
        UpdateFMS_BankReconciliation = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_BankReconciliation(typFMS_BankReconciliation, typConnection)
            ' Empty text means the builder rejected the object or failed, and it has already
            ' reported why, so this returns False without a second report.
            If sSQL = "" Then
                Return False
            End If
            ' ExecSQL signals failure through its Boolean result, and the matching exception is
            ' fetched from the connector separately for the report.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFMS_BankReconciliation = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertFMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As IConnectionVars) As Boolean
        InsertFMS_BankReconciliation = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_BankReconciliation(typFMS_BankReconciliation, typConnection)
            ' The new row's ID is not read back; callers learn only whether the statement ran.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFMS_BankReconciliation = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_Insert_FMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As IConnectionVars) As String
        ' Starts empty, so both a blank-StatementNo rejection and an exception return empty text.
        GetSQL_Insert_FMS_BankReconciliation = ""

        Try
            With typFMS_BankReconciliation
                ' A blank StatementNo is reported, and the still-empty text is returned before any
                ' SQL is added.
                If .StatementNo = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[StatementNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Insert_FMS_BankReconciliation
                End If
                ' Whatever expression text clsBankReconciliation.GetBankReconciliationNo returns
                ' is wrapped in parentheses and evaluated by the server in the same batch, just
                ' before the INSERT. That value is what ends up in ReconciliationNo.
                GetSQL_Insert_FMS_BankReconciliation += " DECLARE  @StatementNo  AS NVARCHAR(50) "
                GetSQL_Insert_FMS_BankReconciliation += " SET  @StatementNo  = (" & clsBankReconciliation.GetBankReconciliationNo(typConnection) & ") " & vbNewLine
                GetSQL_Insert_FMS_BankReconciliation += " INSERT INTO [FMS_BankReconciliation] "
                GetSQL_Insert_FMS_BankReconciliation += " ( "
                ' The column list and the VALUES list below must stay in the same order, one value
                ' per column, so a new column has to be added to both at the same position.
                GetSQL_Insert_FMS_BankReconciliation += "  [FolioNo] "
                GetSQL_Insert_FMS_BankReconciliation += ", [ReconciliationNo] "
                GetSQL_Insert_FMS_BankReconciliation += ", [StatementNo] "
                GetSQL_Insert_FMS_BankReconciliation += ", [StatementDate] "
                GetSQL_Insert_FMS_BankReconciliation += ", [OpeningBalance] "
                GetSQL_Insert_FMS_BankReconciliation += ", [ClosingBalance] "
                GetSQL_Insert_FMS_BankReconciliation += ", [BankAccountID] "
                GetSQL_Insert_FMS_BankReconciliation += ", [CreatedDate] "
                GetSQL_Insert_FMS_BankReconciliation += ", [CreatedByUserID] "
                GetSQL_Insert_FMS_BankReconciliation += ", [LastUpdated] "
                GetSQL_Insert_FMS_BankReconciliation += ", [LastUpdatedByUserID] "
                GetSQL_Insert_FMS_BankReconciliation += ", [StatusID] "
                GetSQL_Insert_FMS_BankReconciliation += ", [OpeningDate] "
                GetSQL_Insert_FMS_BankReconciliation += ", [BankDeposits] "
                GetSQL_Insert_FMS_BankReconciliation += ", [BankWithdrawals] "
                GetSQL_Insert_FMS_BankReconciliation += ", [GLAccountID] "
                GetSQL_Insert_FMS_BankReconciliation += " ) "
                GetSQL_Insert_FMS_BankReconciliation += " VALUES "
                GetSQL_Insert_FMS_BankReconciliation += " ( "
                ' FolioNo is always inserted as an empty SQL string (two single quotes).
                ' GetSQL_FMS_BankReconciliationLastestForAccount filters on exactly that, so a new
                ' row can be found by the latest-for-account lookup while its FolioNo stays empty.
                GetSQL_Insert_FMS_BankReconciliation += "  ''"
                ' The server-built number from @StatementNo fills ReconciliationNo, while the
                ' object's own StatementNo fills the StatementNo column on the next line.
                GetSQL_Insert_FMS_BankReconciliation += ",  @StatementNo "
                GetSQL_Insert_FMS_BankReconciliation += ", " & typConnection.dbcConnector.Str2SQL(.StatementNo)
                GetSQL_Insert_FMS_BankReconciliation += ", " & typConnection.dbcConnector.Date2SQL(.StatementDate)
                ' InvariantCulture always writes a dot as the decimal separator, so 1234.5 stays
                ' 1234.5. A culture using a comma would write 1234,5, and the comma would split it
                ' into two SQL values.
                GetSQL_Insert_FMS_BankReconciliation += ", " & .OpeningBalance.ToString(CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_BankReconciliation += ", " & .ClosingBalance.ToString(CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_BankReconciliation += ", " & .BankAccountID
                ' CreatedDate and LastUpdated both take the server clock through getdate(), and
                ' both user columns take chlHandler.UserID, so the object's own values for these
                ' four fields are ignored on insert.
                GetSQL_Insert_FMS_BankReconciliation += ", getdate() "
                GetSQL_Insert_FMS_BankReconciliation += ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_FMS_BankReconciliation += ", getdate() "
                GetSQL_Insert_FMS_BankReconciliation += ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_FMS_BankReconciliation += ", " & .StatusID
                GetSQL_Insert_FMS_BankReconciliation += ", " & typConnection.dbcConnector.Date2SQL(.OpeningDate)
                GetSQL_Insert_FMS_BankReconciliation += ", " & .BankDeposits.ToString(CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_BankReconciliation += ", " & .BankWithdrawals.ToString(CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_BankReconciliation += ", " & .GLAccountID
                GetSQL_Insert_FMS_BankReconciliation += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetSQL_Insert_FMS_BankReconciliation
    End Function

    ''' <summary>
    ''' Builds the UPDATE text for the object's ID. The empty-StatementNo check runs after the
    ''' DECLARE and SET have already been added, and then returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_FMS_BankReconciliation = ""

        Try
            GetSQL_Update_FMS_BankReconciliation += " DECLARE  @BankReconciliationNo  AS NVARCHAR(50) " & vbNewLine
            GetSQL_Update_FMS_BankReconciliation += " SET  @BankReconciliationNo  = (" & clsBankReconciliation.GetBankReconciliationNo(typConnection) & ") " & vbNewLine
            With typFMS_BankReconciliation
                If .StatementNo = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[StatementNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return ""
                End If
                ' Only editable columns are set here. FolioNo, ReconciliationNo, CreatedDate and
                ' CreatedByUserID keep the values written at insert.
                GetSQL_Update_FMS_BankReconciliation += " UPDATE [FMS_BankReconciliation] "
                GetSQL_Update_FMS_BankReconciliation += " SET "
                GetSQL_Update_FMS_BankReconciliation += "  [StatementNo] = " & typConnection.dbcConnector.Str2SQL(.StatementNo)
                GetSQL_Update_FMS_BankReconciliation += ", [StatementDate] = " & typConnection.dbcConnector.Date2SQL(.StatementDate)
                GetSQL_Update_FMS_BankReconciliation += ", [OpeningBalance] = " & .OpeningBalance.ToString(CultureInfo.InvariantCulture)
                GetSQL_Update_FMS_BankReconciliation += ", [ClosingBalance] = " & .ClosingBalance.ToString(CultureInfo.InvariantCulture)
                GetSQL_Update_FMS_BankReconciliation += ", [BankAccountID] = " & .BankAccountID
                ' LastUpdated and LastUpdatedByUserID come from the server clock and the current
                ' user, not from the object.
                GetSQL_Update_FMS_BankReconciliation += ", [LastUpdated] = getdate() "
                GetSQL_Update_FMS_BankReconciliation += ", [LastUpdatedByUserID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_FMS_BankReconciliation += ", [StatusID] = " & .StatusID
                GetSQL_Update_FMS_BankReconciliation += ", [OpeningDate] = " & typConnection.dbcConnector.Date2SQL(.OpeningDate)
                GetSQL_Update_FMS_BankReconciliation += ", [BankDeposits] = " & .BankDeposits.ToString(CultureInfo.InvariantCulture)
                GetSQL_Update_FMS_BankReconciliation += ", [BankWithdrawals] = " & .BankWithdrawals.ToString(CultureInfo.InvariantCulture)
                GetSQL_Update_FMS_BankReconciliation += ", [GLAccountID] = " & .GLAccountID
                ' The row is chosen by ID alone. An ID that matches no row still produces a valid
                ' statement; it just changes nothing.
                GetSQL_Update_FMS_BankReconciliation += " WHERE "
                GetSQL_Update_FMS_BankReconciliation += " [ID] "
                GetSQL_Update_FMS_BankReconciliation += " = "
                GetSQL_Update_FMS_BankReconciliation += "" & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetSQL_Update_FMS_BankReconciliation
    End Function

    ''' <summary>
    ''' Returns the text only and runs nothing. Because the function ends without a Return, the
    ''' caller receives the value assigned to its name.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_FMS_BankReconciliation = ""

        Try
            GetSQL_Delete_FMS_BankReconciliation = " DELETE [FMS_BankReconciliation] "
            GetSQL_Delete_FMS_BankReconciliation += " WHERE "
            GetSQL_Delete_FMS_BankReconciliation += " [ID] = " & typFMS_BankReconciliation.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Produces the same statement as the object overload, for callers that hold only the ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BankReconciliation(ByVal lBankReconciliationID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_FMS_BankReconciliation = ""

        Try
            GetSQL_Delete_FMS_BankReconciliation = " DELETE [FMS_BankReconciliation] "
            GetSQL_Delete_FMS_BankReconciliation += " WHERE "
            GetSQL_Delete_FMS_BankReconciliation += " [ID] = " & lBankReconciliationID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended as it stands after the FROM clause, so it must carry its own leading
    ''' space and keyword, for example " WHERE [ID] = 7" as GetFMS_BankReconciliation builds it. The
    ''' default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BankReconciliation(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_BankReconciliation = ""

        Try
            GetSQL_FMS_BankReconciliation = " SELECT "
            ' Populate_FMS_BankReconciliation reads each of these columns by name, so removing one
            ' from this list makes that read throw.
            GetSQL_FMS_BankReconciliation += "  [ID] "
            GetSQL_FMS_BankReconciliation += ", [FolioNo] "
            GetSQL_FMS_BankReconciliation += ", [ReconciliationNo] "
            GetSQL_FMS_BankReconciliation += ", [StatementNo] "
            GetSQL_FMS_BankReconciliation += ", [StatementDate] "
            GetSQL_FMS_BankReconciliation += ", [OpeningBalance] "
            GetSQL_FMS_BankReconciliation += ", [ClosingBalance] "
            GetSQL_FMS_BankReconciliation += ", [BankAccountID] "
            GetSQL_FMS_BankReconciliation += ", [CreatedDate] "
            GetSQL_FMS_BankReconciliation += ", [CreatedByUserID] "
            GetSQL_FMS_BankReconciliation += ", [LastUpdated] "
            GetSQL_FMS_BankReconciliation += ", [LastUpdatedByUserID] "
            GetSQL_FMS_BankReconciliation += ", [StatusID] "
            GetSQL_FMS_BankReconciliation += ", [OpeningDate] "
            GetSQL_FMS_BankReconciliation += ", [BankDeposits] "
            GetSQL_FMS_BankReconciliation += ", [BankWithdrawals] "
            GetSQL_FMS_BankReconciliation += ", [GLAccountID] "
            GetSQL_FMS_BankReconciliation += " FROM [FMS_BankReconciliation] "
            GetSQL_FMS_BankReconciliation += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_FMS_BankReconciliationLastestForAccount(ByVal lBankAccountID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_FMS_BankReconciliationLastestForAccount = ""

        Try
            ' TOP 1 with ORDER BY StatementDate DESC picks the non-cancelled reconciliation with
            ' empty FolioNo that has the latest statement date for the account. Rows tied on that
            ' date come back in no guaranteed order.
            GetSQL_FMS_BankReconciliationLastestForAccount += " SELECT TOP 1 * "
            GetSQL_FMS_BankReconciliationLastestForAccount += " FROM FMS_BankReconciliation "
            GetSQL_FMS_BankReconciliationLastestForAccount += " WHERE BankAccountID = " & lBankAccountID
            ' Matches rows whose FolioNo is an empty string, which is how the insert builder
            ' writes every new row.
            GetSQL_FMS_BankReconciliationLastestForAccount += " AND   FMS_BankReconciliation.FolioNo = '' "
            ' The cancelled status value is concatenated as a literal, so the exclusion follows
            ' whatever clsBankRecVariables.BankRecStatusID_Cancelled holds when the text is built.
            GetSQL_FMS_BankReconciliationLastestForAccount += " AND   FMS_BankReconciliation.StatusID <> " & clsBankRecVariables.BankRecStatusID_Cancelled
            GetSQL_FMS_BankReconciliationLastestForAccount += " ORDER BY StatementDate DESC "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_FMS_BankReconciliation_StatementNo(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_BankReconciliation_StatementNo = ""

        Try
            ' Produces a DECLARE and SET fragment, not a query, so that a later statement in the
            ' same batch can use @BankReconciliationStatementNo. The trailing vbNewLine separates
            ' it from that statement.
            GetSQL_FMS_BankReconciliation_StatementNo += " DECLARE  @BankReconciliationStatementNo  AS NVARCHAR(50) "
            GetSQL_FMS_BankReconciliation_StatementNo += "   SET  @BankReconciliationStatementNo  = ("
            ' The scalar subquery must match at most one row: SQL Server raises an error when it
            ' returns more than one and leaves the variable NULL when it returns none.
            GetSQL_FMS_BankReconciliation_StatementNo += " SELECT [StatementNo] "
            GetSQL_FMS_BankReconciliation_StatementNo += " FROM [FMS_BankReconciliation] "
            GetSQL_FMS_BankReconciliation_StatementNo += sCondition & " )" & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_FMS_BankReconciliation_FolioNo(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_BankReconciliation_FolioNo = ""

        Try
            ' Same shape as the StatementNo fragment but fills @BankReconciliationFolioNo, and
            ' sCondition likewise has to narrow the subquery to one row.
            GetSQL_FMS_BankReconciliation_FolioNo = " DECLARE  @BankReconciliationFolioNo  AS NVARCHAR(50) "
            GetSQL_FMS_BankReconciliation_FolioNo += " SET  @BankReconciliationFolioNo  = ("
            GetSQL_FMS_BankReconciliation_FolioNo += " SELECT [FolioNo] "
            GetSQL_FMS_BankReconciliation_FolioNo += " FROM [FMS_BankReconciliation] "
            GetSQL_FMS_BankReconciliation_FolioNo += sCondition & " )" & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Changes only StatusID and leaves LastUpdated and LastUpdatedByUserID as they were, unlike
    ''' the full update. The closing vbNewLine lets callers join several of these into one batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateStatus(ByVal lBankReconcilationID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_UpdateStatus = ""
        Try
            GetSQL_UpdateStatus += " UPDATE [FMS_BankReconciliation] "
            GetSQL_UpdateStatus += "   SET StatusID = " & lStatusID
            GetSQL_UpdateStatus += " WHERE ID = " & lBankReconcilationID & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetFMS_BankReconciliation(ByVal lFMS_BankReconciliationID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_BankReconciliation
        ' The caller receives this pre-made object if building the clause throws; otherwise the
        ' string overload's result replaces it.
        GetFMS_BankReconciliation = New cls_FMS_BankReconciliation

        Try
            ' A Long joins without quotes, so ID 42 gives the clause " WHERE [ID] = 42", which is
            ' passed to the string overload.
            GetFMS_BankReconciliation = GetFMS_BankReconciliation(" WHERE [ID] = " & lFMS_BankReconciliationID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    Public Shared Function GetFMS_BankReconciliation(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_BankReconciliation
        GetFMS_BankReconciliation = New cls_FMS_BankReconciliation

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_BankReconciliation(typConnection, sSearchClause)
            ' Populate is called without a row index, so only row 0 is mapped even when the clause
            ' matches several rows, and no match yields a new unfilled object.
            GetFMS_BankReconciliation = Populate_FMS_BankReconciliation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function Get_FMS_BankReconciliationLastestForAccount(ByVal lBankAccountID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_BankReconciliation
        Get_FMS_BankReconciliationLastestForAccount = New cls_FMS_BankReconciliation

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_BankReconciliationLastestForAccount(lBankAccountID, typConnection)
            ' When the account has no qualifying reconciliation, the empty dataset makes Populate
            ' return a new unfilled object, so callers must tell "none" from a real record by its
            ' fields, not by Nothing.
            Get_FMS_BankReconciliationLastestForAccount = Populate_FMS_BankReconciliation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
