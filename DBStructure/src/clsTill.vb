' Maps rows of the Till table to cls_Till objects and builds the SQL text that reads, inserts,
' updates and deletes them. Reads go from GetTill to GetSQL_Till, then the connector's GetDataSet,
' then Populate_Till. Writes go from InsertTill or UpdateTill to the matching GetSQL builder and
' then to ExecSQL. Each shared method takes an IConnectionVars whose dbcConnector runs SQL and
' whose chlHandler reports errors, and each catches its own exceptions and reports them there
' instead of throwing. The cash balance changes only through UpdateTillBalance, while GetDetails
' serves AdvancedTextBox lookups through the handler's DatabaseObject.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Implements iGetDetails so an AdvancedTextBox can resolve a till by ID, code or description;
''' every other member is Shared and needs no instance.
''' </summary>
Public Class clsTill
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Copies one row of the first table into a new cls_Till; lRow picks the row and defaults to
    ''' the first. When nothing is copied, because of the DatasetIsEmpty result or an exception, the
    ''' caller still gets an object, holding default values or the fields filled before the failure.
    ''' </summary>
    Public Shared Function Populate_Till(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_Till
        Dim typTill As New cls_Till
        Try
            ' Fields are read only when DatasetIsEmpty reports False; a True result falls through
            ' and returns the unfilled object without any error report.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTill.ID = .Item("ID")
                        typTill.Code = .Item("Code").ToString
                        typTill.Description = .Item("Description").ToString
                        typTill.BankAccountID = .Item("BankAccountID")
                        typTill.PrinterID = .Item("PrinterID")
                        typTill.CashDrawerID = .Item("CashDrawerID")
                        typTill.CashBalance = .Item("CashBalance")
                        typTill.CutPaperID = .Item("CutPaperID")
                        typTill.UserID = .Item("UserID")
                        ' Only LastUpdated and Created are checked for DBNull; every other column
                        ' is assigned as read.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typTill.LastUpdated = .Item("LastUpdated")
                        End If
                        If Not IsDBNull(.Item("Created")) Then
                            typTill.Created = .Item("Created")
                        End If
                        typTill.Active = .Item("Active")
                        typTill.WarehouseID = .Item("WarehouseID")
                        typTill.PettyCashBankAccountID = .Item("PettyCashBankAccountID")
                    End With
                ' On the Error result, the connector's stored exception is what gets reported, not
                ' a new one.
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTill
    End Function
    ''' <summary>
    ''' Builds the UPDATE text with GetSQL_Update_Till and runs it; a False from ExecSQL is reported
    ''' with the connector's last exception and returned to the caller.
    ''' </summary>
    Public Shared Function UpdateTill(ByVal typTill As cls_Till, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String
            sSQL = ""

            sSQL = GetSQL_Update_Till(typTill, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Same flow as UpdateTill but with the INSERT text; the new ID is not read back, so callers
    ''' needing it must query again, for example by code.
    ''' </summary>
    Public Shared Function InsertTill(ByVal typTill As cls_Till, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = GetSQL_Insert_Till(typTill, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Returns the INSERT statement as text; the column list and the VALUES list must stay in the
    ''' same order, so any column added to one needs the matching value added at the same position
    ''' in the other.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Till(ByVal typTill As cls_Till, typConnection As IConnectionVars) As String
        Dim sSQL = ""
        Try
            With typTill
                ' An empty Code stops the build after an error report and returns an empty string,
                ' which is what InsertTill then passes to ExecSQL.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [Till] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Code] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [BankAccountID] "
                sSQL = sSQL & ", [PrinterID] "
                sSQL = sSQL & ", [CashDrawerID] "
                sSQL = sSQL & ", [CashBalance] "
                sSQL = sSQL & ", [CutPaperID] "
                sSQL = sSQL & ", [UserID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [Created] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [PettyCashBankAccountID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Str2SQL on the connector formats the two string fields as SQL literals, while
                ' the numeric IDs are joined as their plain text.
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .BankAccountID
                sSQL = sSQL & ", " & .PrinterID
                sSQL = sSQL & ", " & .CashDrawerID
                ' InvariantCulture keeps the decimal point as a dot whatever the machine's
                ' culture, so 12.5 is written as 12.5 rather than 12,5.
                sSQL = sSQL & ", " & .CashBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .CutPaperID
                sSQL = sSQL & ", " & .UserID
                ' LastUpdated comes from the database server's clock through getdate(), not from
                ' the object, while Created is taken from the object.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.Created)
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & ", " & .WarehouseID
                sSQL = sSQL & ", " & .PettyCashBankAccountID

                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' When building fails, the returned text is a call to the LogCriticalError procedure
            ' with the method name, so the caller still gets SQL that runs, but it logs instead of
            ' inserting.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the UPDATE statement for the row whose ID matches typTill.ID, overwriting every
    ''' listed column with the object's values; the same empty-Code check and error-text fallback as
    ''' the insert builder apply.
    ''' </summary>
    Public Shared Function GetSQL_Update_Till(typTill As cls_Till, typConnection As IConnectionVars) As String
        Dim sSQL = ""
        Try
            With typTill
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [Till] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [BankAccountID] = " & .BankAccountID
                sSQL = sSQL & ", [PrinterID] = " & .PrinterID
                sSQL = sSQL & ", [CashDrawerID] = " & .CashDrawerID
                ' CashBalance is left out of the SET list, so saving a till never overwrites its
                ' balance; the balance is changed only by UpdateTillBalance's relative update.
                sSQL = sSQL & ", [CutPaperID] = " & .CutPaperID
                sSQL = sSQL & ", [UserID] = " & .UserID
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [Created] = " & typConnection.dbcConnector.Date2SQL(.Created)
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [PettyCashBankAccountID] = " & .PettyCashBankAccountID

                ' The row is chosen by ID alone, so typTill.ID must already hold the stored row's
                ' ID; with an ID that matches no row the statement runs and changes nothing.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only returns the DELETE text for typTill.ID; nothing in this class executes it, so the
    ''' caller must run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Till(typTill As cls_Till, typConnection As IConnectionVars) As String
        Dim sSQL = ""
        Try
            sSQL = " DELETE [Till] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTill.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the base SELECT of every Till column, with sCondition appended as given.
    ''' </summary>
    Public Shared Function GetSQL_Till(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [BankAccountID] "
            sSQL = sSQL & ", [PrinterID] "
            sSQL = sSQL & ", [CashDrawerID] "
            sSQL = sSQL & ", [CashBalance] "
            sSQL = sSQL & ", [CutPaperID] "
            sSQL = sSQL & ", [UserID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [Created] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & ", [PettyCashBankAccountID] "
            sSQL = sSQL & " FROM [Till] "
            ' The FROM part ends with a space, so sCondition needs its own keyword but no leading
            ' space; for example " WHERE [ID] = 7" or " ORDER BY [Code]".
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the ID in a WHERE clause, so 7 becomes " WHERE [ID] = 7", and delegates to the string
    ''' overload.
    ''' </summary>
    Public Shared Function GetTill(lTillID As Long, typConnection As IConnectionVars) As cls_Till
        Dim typTill As New cls_Till
        Try
            typTill = GetTill(" WHERE [ID] = " & lTillID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTill
    End Function
    ''' <summary>
    ''' sSearchClause is appended unchanged after FROM, and only the first returned row is copied,
    ''' so a clause that matches several tills yields just the first.
    ''' </summary>
    Public Shared Function GetTill(sSearchClause As String, typConnection As IConnectionVars) As cls_Till
        Dim typTill As New cls_Till
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Till(typConnection, sSearchClause)
            typTill = Populate_Till(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTill
    End Function
    ''' <summary>
    ''' Checks whether another till already uses sCode; pass the edited till's ID as lExceptID so
    ''' the till does not count as a duplicate of itself.
    ''' </summary>
    Public Shared Function IsExist_Till(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sSearch As String = ""
            sSearch = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            ' For example, sCode "T1" and lExceptID 5 give " WHERE Code = " followed by the
            ' Str2SQL form of "T1", then " AND ID <> 5".
            sSearch = sSearch & " AND ID <> " & lExceptID
            sSQL = GetSQL_Till(typConnection, sSearch)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Returns False only on the False result from DatasetIsEmpty; the True result and the
            ' Error result both return True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, so a failed check also returns True.
        Return True
    End Function
    ''' <summary>
    ''' Adds decAmount to the stored balance inside the database; a negative amount lowers it. With
    ''' a balance of 100 and decAmount -25.5, the SET becomes "[CashBalance] + -25.5" and leaves
    ''' 74.5.
    ''' </summary>
    Public Shared Function UpdateTillBalance(ByVal lTillID As Long, ByVal decAmount As Decimal, ByVal bWithinTxn As Boolean, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""
        Try

            sSQL = " UPDATE [Till] "
            sSQL = sSQL & " SET "
            ' The sum is computed by the server from the current column value rather than from a
            ' value read earlier, so the result does not depend on a balance the caller may hold
            ' in memory.
            sSQL = sSQL & "  [CashBalance] = [CashBalance] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL = sSQL & " WHERE [ID] = " & lTillID

            ' When bWithinTxn is True the caller has already opened the transaction and owns its
            ' commit or rollback; this method then only executes the statement through
            ' ExecTransaction.
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit, rollback and the error report happen only for a transaction opened here;
            ' inside a caller's transaction a failure is just returned as False.
            If Not bWithinTxn Then
                If bResult Then
                    bResult = typConnection.dbcConnector.CommitTransaction
                End If
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Looks up one till by the field named in eSearch, using the handler's DatabaseObject rather
    ''' than an IConnectionVars. On a single match it writes the ID, code and description back
    ''' through the ByRef arguments and returns True; sSearch1 and sSearch2 are not used.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' For code or description searches the query is wrapped in a TOP 2 subquery, so two
            ' rows are enough to tell a unique match from an ambiguous one without reading every
            ' duplicate.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL = sSQL & " SELECT TOP 2 * FROM ("
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [Till].[ID] "
            sSQL = sSQL & ", [Till].[Code] "
            sSQL = sSQL & ", [Till].[Description] "
            sSQL = sSQL & " FROM [Till] "
            Dim ds As DataSet
            ' An ID search filters on the primary key directly and skips the wrapper, since at
            ' most one row can match.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " WHERE [Till].[ID] = " & lID
            Else
                sSQL = sSQL & " ) As [Till] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL = sSQL & " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            ds = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Values are read only on the True result from DatasetIsEmpty; the False and Error
            ' results both return False and leave the ByRef arguments unchanged.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    ' Two rows mean the code or description is shared by several tills, so nothing
                    ' is written back and the lookup reports no match.
                    If ds.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = ds.Tables(0).Rows(0)("Code")
                    sDescription = ds.Tables(0).Rows(0)("Description")
                    lID = ds.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
