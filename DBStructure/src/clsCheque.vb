' Reads, inserts and updates rows of the FMS_ChequeRegister table by building SQL text and passing
' it to the connection's connector. Reads go from GetCheque to GetSQL_Cheque, then to the
' connector's GetDataSet, then to Populate_Cheque, which copies one row into a cls_ChequeRegister
' entity. Writes use the GetSQL_* builders, and either clsCommonFunctions.CompleteTransaction or
' an explicit Begin/Exec/Commit sequence runs the result. Every method reports exceptions through
' the connection's chlHandler.Err_Handler instead of rethrowing, so callers get an empty entity,
' False, or a fallback SQL string. The private GetDetails implements iGetDetails for lookups by ID
' or cheque number.
Imports AdvancedTextBox
Imports CentralHandlerLibrary

Public Class clsCheque

    Implements iGetDetails

    ''' <summary>
    ''' Looks up one cheque by its ID by building a WHERE clause and delegating to the string
    ''' overload; on any failure the freshly constructed entity is returned.
    ''' </summary>
    Public Shared Function GetCheque(ByVal lChequeID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ChequeRegister

        Dim typCheque As New LANTAVIA.Entities.cls_ChequeRegister

        Try

            ' The leading space matters because GetSQL_Cheque appends the clause directly after
            ' its FROM clause; for ID 42 this produces "... FROM [FMS_ChequeRegister]  WHERE [ID]
            ' = 42".
            typCheque = GetCheque(" WHERE [ID] = " & CStr(lChequeID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (typCheque)

    End Function

    ''' <summary>
    ''' sSearchClause is appended verbatim after the FROM clause, so it must begin with a space and
    ''' include the WHERE keyword itself; because the query uses TOP 1, only the first matching row
    ''' is ever read.
    ''' </summary>
    Public Shared Function GetCheque(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ChequeRegister

        Dim typCheque As New LANTAVIA.Entities.cls_ChequeRegister

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim eResult As LANTAVIA.Enums.TrueFalseErrorType

            sSQL = GetSQL_Cheque(sSearchClause, typConnection)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty gives a three-way answer: No means rows exist, True means no rows
            ' came back, and Error means the query failed, in which case the connector's stored
            ' exception is reported.
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eResult
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    ' Row 0 is the only row the TOP 1 query can return.
                    typCheque = Populate_Cheque(dtsDataset, typConnection, 0)
                ' When nothing matches, no error is raised, and the caller receives the newly
                ' constructed entity unchanged.
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (typCheque)

    End Function

    ''' <summary>
    ''' Inserts a single cheque by running its INSERT text through CompleteTransaction and returning
    ''' that call's result; if an exception escapes, the transaction is rolled back and False is
    ''' returned.
    ''' </summary>
    Public Shared Function InsertCheque(ByVal typCheque As LANTAVIA.Entities.cls_ChequeRegister, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_Cheque(typCheque, typConnection) & vbNewLine

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)


        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as InsertCheque but for the full UPDATE keyed on the entity's ID.
    ''' </summary>
    Public Shared Function UpdateCheque(ByVal typCheque As LANTAVIA.Entities.cls_ChequeRegister, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""

            ' sSQL starts empty, so this concatenation is equivalent to a plain assignment.
            sSQL = sSQL & GetSQL_Update_Cheque(typCheque, typConnection)

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Inserts all cheques inside one transaction. Each INSERT runs in array order, the loop stops
    ''' at the first failure, and the batch is committed only if every insert succeeded. For
    ''' example, with three cheques where the second fails, the loop exits at i = 1, the third is
    ''' never sent, and the rollback also undoes the first.
    ''' </summary>
    Public Shared Function InsertCheques(ByVal typCheques() As LANTAVIA.Entities.cls_ChequeRegister, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' bResult starts as False, so an empty array skips the loop, leaves the result False, and
        ' causes a rollback and an error report. A Nothing array throws on .Length and is handled
        ' by the Catch.
        Dim bResult As Boolean

        Try

            Dim sSQL As String = ""
            Dim i As Integer
            typConnection.dbcConnector.BeginTransaction()

            For i = 0 To typCheques.Length - 1
                sSQL = (GetSQL_Insert_Cheque(typCheques(i), typConnection))
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bResult = False Then
                    Exit For
                End If
            Next

            If bResult = True Then
                ' The commit's own result overwrites bResult, so a failed commit also leads to the
                ' rollback below.
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This single check covers both a failed insert and a failed commit, and it reports
            ' whatever exception the connector last recorded.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            bResult = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Copies row lRow of the first table into a new entity. lRow is narrowed to Integer, and an
    ''' out-of-range index throws into the Catch. Fields assigned before an exception stay set, so a
    ''' partly filled entity can be returned.
    ''' </summary>
    Public Shared Function Populate_Cheque(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_ChequeRegister
        Dim typCheque As New LANTAVIA.Entities.cls_ChequeRegister

        Try

            Dim eResult As LANTAVIA.Enums.TrueFalseErrorType
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' No branch handles True, so an empty dataset quietly returns the blank entity.
            Select Case eResult
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typCheque.ID = CLng(.Item("ID"))
                        typCheque.ChequeNo = .Item("ChequeNo").ToString
                        typCheque.BankAccountID = CLng(.Item("BankAccountID"))
                        typCheque.CreditorID = CLng(.Item("CreditorID"))
                        ' Only the three date columns are checked for DBNull. A null in any column
                        ' converted with CLng, CDec or CType throws an InvalidCastException, which
                        ' the Catch reports.
                        If Not (IsDBNull(.Item("ChequeDate"))) Then
                            typCheque.ChequeDate = CDate(.Item("ChequeDate"))
                        End If
                        typCheque.StatusID = CLng(.Item("StatusID"))
                        typCheque.Amount = CDec(.Item("Amount"))
                        typCheque.StatusChangedBy = CLng(.Item("StatusChangedBy"))
                        typCheque.WrittenBy = CLng(.Item("WrittenBy"))
                        If Not (IsDBNull(.Item("WrittenTxnDate"))) Then
                            typCheque.WrittenTxnDate = CDate(.Item("WrittenTxnDate"))
                        End If
                        If Not (IsDBNull(.Item("CreatedDate"))) Then
                            typCheque.CreatedDate = CDate(.Item("CreatedDate"))
                        End If
                        typCheque.CreatedBy = CLng(.Item("CreatedBy"))
                        typCheque.ChequeRunID = CLng(.Item("ChequeRunID"))
                        typCheque.ChequeTypeID = CLng(.Item("ChequeTypeID"))
                        typCheque.PromptPaymentID = CLng(.Item("PromptPaymentID"))
                        typCheque.RemittanceNotPrint = CType(.Item("RemittanceNotPrint"), Integer)
                    End With
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (typCheque)

    End Function

    ''' <summary>
    ''' Builds an UPDATE of every column except CreatedDate and CreatedBy, keyed on .ID.
    ''' WrittenTxnDate is taken from the server's getdate() rather than from the entity.
    ''' </summary>
    Public Shared Function GetSQL_Update_Cheque(ByVal typCheque As LANTAVIA.Entities.cls_ChequeRegister, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typCheque
                sSQL = " UPDATE [FMS_ChequeRegister] " & vbNewLine
                sSQL = sSQL & " SET " & vbNewLine
                sSQL = sSQL & "  [ChequeNo] = " & typConnection.dbcConnector.Str2SQL(.ChequeNo) & vbNewLine
                sSQL = sSQL & ", [BankAccountID] = " & CStr(.BankAccountID) & vbNewLine
                sSQL = sSQL & ", [CreditorID] = " & CStr(.CreditorID) & vbNewLine
                sSQL = sSQL & ", [ChequeDate] = " & typConnection.dbcConnector.Date2SQL(.ChequeDate) & vbNewLine
                sSQL = sSQL & ", [StatusID] = " & CStr(.StatusID) & vbNewLine
                ' Invariant-culture formatting always writes a point as the decimal separator. For
                ' example, 1234.5 becomes "1234.5", whereas under a comma locale it would be
                ' "1234,5", which SQL would read as two separate values.
                sSQL = sSQL & ", [Amount] = " & .Amount.ToString(Globalization.CultureInfo.InvariantCulture) & vbNewLine
                sSQL = sSQL & ", [StatusChangedBy] = " & CStr(.StatusChangedBy) & vbNewLine
                sSQL = sSQL & ", [WrittenBy] = " & CStr(.WrittenBy) & vbNewLine
                sSQL = sSQL & ", [WrittenTxnDate] = getdate() " & vbNewLine
                ' From here on no vbNewLine is appended, but each fragment begins with a comma or
                ' a spaced keyword, so the statement still parses.
                sSQL = sSQL & ", [ChequeRunID] = " & CStr(.ChequeRunID)
                sSQL = sSQL & ", [ChequeTypeID] = " & CStr(.ChequeTypeID)
                sSQL = sSQL & ", [PromptPaymentID] = " & CStr(.PromptPaymentID)
                sSQL = sSQL & ", [RemittanceNotPrint] = " & CStr(.RemittanceNotPrint)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & CStr(.ID)
            End With

        Catch ex As Exception
            ' When building fails, the method returns this procedure call instead of the UPDATE,
            ' so a caller that executes the result runs LogCriticalError with this method's name.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Builds the INSERT for one cheque. The ID column is not listed, so its value comes from the
    ''' database. The column list and the VALUES list must stay in the same order, position by
    ''' position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Cheque(ByVal typCheque As LANTAVIA.Entities.cls_ChequeRegister, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typCheque
                sSQL = " INSERT INTO [FMS_ChequeRegister] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ChequeNo] "
                sSQL = sSQL & ", [BankAccountID] "
                sSQL = sSQL & ", [CreditorID] "
                sSQL = sSQL & ", [ChequeDate] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [Amount] "
                sSQL = sSQL & ", [StatusChangedBy] "
                sSQL = sSQL & ", [WrittenBy] "
                sSQL = sSQL & ", [WrittenTxnDate] "
                sSQL = sSQL & ", [CreatedDate] "
                sSQL = sSQL & ", [CreatedBy] "
                sSQL = sSQL & ", [ChequeRunID] "
                sSQL = sSQL & ", [ChequeTypeID] "
                sSQL = sSQL & ", [PromptPaymentID] "
                sSQL = sSQL & ", [RemittanceNotPrint] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.ChequeNo)
                sSQL = sSQL & ", " & CStr(.BankAccountID)
                sSQL = sSQL & ", " & CStr(.CreditorID)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ChequeDate)
                sSQL = sSQL & ", " & CStr(.StatusID)
                sSQL = sSQL & ", " & .Amount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & CStr(.StatusChangedBy)
                sSQL = sSQL & ", " & CStr(.WrittenBy)
                ' Unlike CreatedDate, which uses the server's getdate(), WrittenTxnDate here comes
                ' from the entity through Date2SQL.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.WrittenTxnDate)
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & CStr(.CreatedBy)
                sSQL = sSQL & ", " & CStr(.ChequeRunID)
                sSQL = sSQL & ", " & CStr(.ChequeTypeID)
                sSQL = sSQL & ", " & CStr(.PromptPaymentID)
                sSQL = sSQL & ", " & CStr(.RemittanceNotPrint)
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Returns the SELECT used by GetCheque, with sCondition appended directly, for example " WHERE
    ''' [ID] = 42". The column list must contain every column Populate_Cheque reads. An empty
    ''' condition returns whichever single row SQL Server picks, because TOP 1 has no ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_Cheque(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = sSQL & " SELECT TOP 1 "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ChequeNo] "
            sSQL = sSQL & ", [BankAccountID] "
            sSQL = sSQL & ", [CreditorID] "
            sSQL = sSQL & ", [ChequeDate] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [Amount] "
            sSQL = sSQL & ", [StatusChangedBy] "
            sSQL = sSQL & ", [WrittenBy] "
            sSQL = sSQL & ", [WrittenTxnDate] "
            sSQL = sSQL & ", [CreatedDate] "
            sSQL = sSQL & ", [CreatedBy] "
            sSQL = sSQL & ", [ChequeRunID] "
            sSQL = sSQL & ", [ChequeTypeID] "
            sSQL = sSQL & ", [PromptPaymentID] "
            sSQL = sSQL & ", [RemittanceNotPrint] "
            sSQL = sSQL & " FROM [FMS_ChequeRegister] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Builds a partial UPDATE for a status change. StatusChangedBy is stamped with the current
    ''' handler's UserID instead of the entity's value. ChequeNo, BankAccountID, WrittenBy and
    ''' ChequeTypeID are left untouched, and WrittenTxnDate comes from the entity.
    ''' </summary>
    Public Shared Function GetSQL_UpdateChequeStatus(ByVal typCheque As LANTAVIA.Entities.cls_ChequeRegister, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = "  UPDATE FMS_ChequeRegister "
            sSQL = sSQL & " SET StatusID = " & CStr(typCheque.StatusID)
            sSQL = sSQL & " , CreditorID = " & CStr(typCheque.CreditorID)
            sSQL = sSQL & " , StatusChangedBy = " & CStr(typConnection.chlHandler.UserID)
            sSQL = sSQL & " , ChequeRunID = " & CStr(typCheque.ChequeRunID)
            sSQL = sSQL & " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(typCheque.ChequeDate)
            sSQL = sSQL & " , WrittenTxnDate = " & typConnection.dbcConnector.Date2SQL(typCheque.WrittenTxnDate)
            sSQL = sSQL & " , Amount = " & typCheque.Amount.ToString(Globalization.CultureInfo.InvariantCulture)
            sSQL = sSQL & " , PromptPaymentID = " & CStr(typCheque.PromptPaymentID)
            sSQL = sSQL & ", RemittanceNotPrint = " & CStr(typCheque.RemittanceNotPrint)
            sSQL = sSQL & " WHERE ID = " & CStr(typCheque.ID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Builds the UPDATE that assigns a cheque to a creditor with a status, date and amount. Both
    ''' StatusChangedBy and WrittenBy are set to the current UserID, and WrittenTxnDate is set to
    ''' server time. The method only returns the text, so the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_ReserveCheque(ByVal lChequeID As Long, ByVal lStatusID As Long, ByVal lCreditorID As Long, ByVal dteChequeDate As Date, ByVal decAmount As Decimal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = "  UPDATE FMS_ChequeRegister "
            sSQL = sSQL & " SET StatusID = " & CStr(lStatusID)
            sSQL = sSQL & " , CreditorID = " & CStr(lCreditorID)
            sSQL = sSQL & " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(dteChequeDate)
            sSQL = sSQL & " , Amount = " & decAmount.ToString(Globalization.CultureInfo.InvariantCulture)
            sSQL = sSQL & " , StatusChangedBy = " & CStr(typConnection.chlHandler.UserID)
            sSQL = sSQL & " , WrittenBy = " & CStr(typConnection.chlHandler.UserID)
            sSQL = sSQL & " , WrittenTxnDate = getdate() "
            sSQL = sSQL & " WHERE ID = " & CStr(lChequeID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Implements the iGetDetails lookup. It searches by ID, or by cheque number with optional
    ''' bank-account and status filters, and returns True only when exactly one row matches, writing
    ''' the ByRef lID, sCode and sDescription from that row.
    ''' </summary>
    Private Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try

            Dim sSQL As String
            Dim dtsDataset As DataSet

            sSQL = ""
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ChequeNo] "
            sSQL = sSQL & " FROM [FMS_ChequeRegister] as [Chq]"
            ' An ID search ignores sSearch1 and sSearch2 entirely.
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [Chq].[ID] = " & CStr(lID)
            Else
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    ' The Code and Description modes both compare against ChequeNo; they differ
                    ' only in which ByRef argument supplies the value.
                    Case eSearchField.Code
                        sSQL = sSQL & " [ChequeNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = sSQL & " [ChequeNo] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' sSearch1 filters on BankAccountID and sSearch2 on StatusID. Both are passed
                ' through Str2SQL as text rather than converted to numbers, and an empty string
                ' skips that filter.
                If sSearch1 <> "" Then
                    sSQL = sSQL & " AND BankAccountID = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
                End If

                If sSearch2 <> "" Then
                    sSQL = sSQL & " AND StatusID = " & chlHandler.DatabaseObject.Str2SQL(sSearch2)
                End If
            End If

            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Only the No case falls through to read the row. Error is reported, and an empty or
            ' any other result returns False without a message.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.No

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case Else
                    Return False
            End Select

            ' More than one match counts as ambiguous and fails the lookup. For example, the same
            ' cheque number in two bank accounts matches twice unless sSearch1 narrows it to one
            ' account.
            If dtsDataset.Tables(0).Rows.Count > 1 Then
                Return False
            End If

            ' Code and description both receive ChequeNo, because this lookup has no separate
            ' description column.
            sCode = dtsDataset.Tables(0).Rows(0).Item("ChequeNo").ToString
            sDescription = dtsDataset.Tables(0).Rows(0).Item("ChequeNo").ToString
            lID = CType(dtsDataset.Tables(0).Rows(0).Item("ID"), Long)

            Return (True)

        Catch ex As Exception
            ' Errors here are reported with Exclamation instead of Critical, and control then
            ' falls through to Return False.
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return (False)

    End Function

    ''' <summary>
    ''' Builds an empty DataView over a new nine-column table for the caller to fill with cheque,
    ''' creditor and payment details. No rows are added here. ChequeAmount is typed as String, not
    ''' as a number. If an exception occurs, the parameterless DataView created above is returned
    ''' with no table attached.
    ''' </summary>
    Public Shared Function InitialiseAutoChequeDataView(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        Dim dtvAutoCheque As New DataView

        Try

            Dim dtbDataTable As New DataTable

            dtbDataTable.Columns.Add(New DataColumn("ChequeID", GetType(System.Int64)))
            dtbDataTable.Columns.Add(New DataColumn("ChequeNumber", GetType(System.String)))
            dtbDataTable.Columns.Add(New DataColumn("CreditorCode", GetType(System.String)))
            dtbDataTable.Columns.Add(New DataColumn("CreditorDesc", GetType(System.String)))
            dtbDataTable.Columns.Add(New DataColumn("PaymentID", GetType(System.Int64)))
            dtbDataTable.Columns.Add(New DataColumn("PaymentNumber", GetType(System.String)))
            dtbDataTable.Columns.Add(New DataColumn("ChequeAmount", GetType(System.String)))
            dtbDataTable.Columns.Add(New DataColumn("ChequeType", GetType(Integer)))
            dtbDataTable.Columns.Add(New DataColumn("RemittanceNotPrint", GetType(System.Int32)))

            dtvAutoCheque = New DataView(dtbDataTable)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvAutoCheque

    End Function

End Class
