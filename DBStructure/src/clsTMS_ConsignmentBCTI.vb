' Maps rows of the TMS_ConsignmentBCTI table to cls_TMS_ConsignmentBCTI objects and back, using
' SQL text built by string concatenation. Read methods build a SELECT with
' GetSQL_TMS_ConsignmentBCTI, fetch a DataSet through typConnection.dbcConnector, and pass it to
' Populate_TMS_ConsignmentBCTIList, which turns each row of the first table into an object. Write
' methods open a transaction on that same connector, execute one statement, commit only when
' execution succeeded, and otherwise roll back. Failures are reported through
' typConnection.chlHandler.Err_Handler rather than rethrown, and the method then returns a
' fallback value.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Holds only Shared methods and no state of its own; every call receives the connector and error
''' handler it needs through the IConnectionVars argument.
''' </summary>
Public Class clsTMS_ConsignmentBCTI
#Region "IConsignmentBCTI"

    ''' <summary>
    ''' Turns the first table of a DataSet into a list, reading every column by name. An empty
    ''' DataSet or an error both give an empty list. An exception part-way through gives the rows
    ''' converted before the failing one.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentBCTIList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
                                  Optional ByVal iRow As Integer = 0) As List(Of cls_TMS_ConsignmentBCTI)
        Dim lstTMS_ConsignmentBCTI As New List(Of cls_TMS_ConsignmentBCTI)

        Try
            Dim typResult As TrueFalseErrorType
            ' DatasetIsEmpty returns one of three states, so an empty result (True) and a failed
            ' check (Error) are handled separately. Only Error is reported.
            typResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case typResult
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'do nothing...
                Case TrueFalseErrorType.False
                    ' Only Tables(0) is read. Any further tables in the DataSet are ignored.
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_ConsignmentBCTI As New cls_TMS_ConsignmentBCTI

                        ' CLng and CDbl throw on a DBNull value. The Catch below then ends the
                        ' loop, so a null in any of these columns cuts the list short at that row.
                        typTMS_ConsignmentBCTI.ID = CLng(drRow.Item("ID"))
                        typTMS_ConsignmentBCTI.DebtorID = CLng(drRow.Item("DebtorID"))
                        typTMS_ConsignmentBCTI.BCTI_Reference = drRow.Item("BCTI_Reference").ToString()
                        typTMS_ConsignmentBCTI.BCTI_ProposedAmt = CDbl(drRow.Item("BCTI_ProposedAmt"))
                        typTMS_ConsignmentBCTI.BCTI_PaymentAmt = CDbl(drRow.Item("BCTI_PaymentAmt"))
                        typTMS_ConsignmentBCTI.BCTI_InvoiceNo = drRow.Item("BCTI_InvoiceNo").ToString()
                        ' Date columns may be null. When they are, the property keeps whatever
                        ' value a new cls_TMS_ConsignmentBCTI starts with, and that value is what
                        ' a later update writes back.
                        If Not IsDBNull(drRow.Item("BCTI_InvoiceDate")) Then
                            typTMS_ConsignmentBCTI.BCTI_InvoiceDate = CDate(drRow.Item("BCTI_InvoiceDate"))
                        End If
                        If Not IsDBNull(drRow.Item("BCTI_FileDate")) Then
                            typTMS_ConsignmentBCTI.BCTI_FileDate = CDate(drRow.Item("BCTI_FileDate"))
                        End If
                        typTMS_ConsignmentBCTI.ConsignmentID = CLng(drRow.Item("ConsignmentID"))
                        typTMS_ConsignmentBCTI.ConsignCreditID = CLng(drRow.Item("ConsignCreditID"))
                        ' The stored integer is cast straight to the enum. The write methods
                        ' reverse this with CInt(.Reconciled), so the column and the enum must
                        ' share the same numeric values.
                        typTMS_ConsignmentBCTI.Reconciled = CType(drRow.Item("Reconciled"), YesNoType)

                        lstTMS_ConsignmentBCTI.Add(typTMS_ConsignmentBCTI)

                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return lstTMS_ConsignmentBCTI

    End Function

    ''' <summary>
    ''' Writes every column of an existing row, matched on its ID, inside a transaction. Returns
    ''' True only when both the execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentBCTI(ByVal typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolResult As Boolean = False

        Try
            Dim strSQL As String = ""

            'Begin the SQL transaction
            typConnection.dbcConnector.BeginTransaction()

            'Get the SQL 
            strSQL = clsTMS_ConsignmentBCTI.GetSQL_Update_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI, typConnection)

            ' The SQL is passed on as built. If GetSQL_Update_TMS_ConsignmentBCTI failed, it is an
            ' empty string or a LogCriticalError call, not an UPDATE.
            bolResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolResult = True Then
                ' The result is overwritten by the commit outcome, so a failed commit also takes
                ' the rollback branch below.
                bolResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bolResult = False Then
                ' One rollback and report path covers both a failed execute and a failed commit.
                ' The error reported is the one stored on the connector.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bolResult
    End Function

    ''' <summary>
    ''' Changes only the Reconciled column of one row. Other columns are untouched, so no full
    ''' object or BCTI_Reference check is needed.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentBCTI_Reconcile(ByVal lTMS_ConsignmentBCTI_ID As Long, ByVal bReconciled As Boolean, _
                                                               ByVal typConnection As IConnectionVars) As Boolean
        Dim bolResult As Boolean = False

        Try
            Dim strSQL As String = ""
            Dim eReconciled As YesNoType
            ' Maps the Boolean to the enum before converting to an integer, keeping the stored
            ' value in line with what Populate reads back through CType.
            If bReconciled = True Then
                eReconciled = YesNoType.Yes
            Else
                eReconciled = YesNoType.No
            End If

            'Begin the SQL transaction
            typConnection.dbcConnector.BeginTransaction()

            'Get the SQL 
            strSQL = " UPDATE [TMS_ConsignmentBCTI] "
            strSQL &= " SET "
            ' With bReconciled False and ID 42, the text becomes " UPDATE [TMS_ConsignmentBCTI]
            ' SET  [Reconciled] = " followed by CInt(YesNoType.No), then " WHERE  [ID]  = 42".
            strSQL &= " [Reconciled] = " & CInt(eReconciled)
            strSQL &= " WHERE "
            strSQL &= " [ID] "
            strSQL &= " = "
            strSQL &= lTMS_ConsignmentBCTI_ID

            bolResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolResult = True Then
                bolResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bolResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bolResult
    End Function

    ''' <summary>
    ''' Inserts one new row in a transaction, using the same execute, commit, or roll back sequence
    ''' as UpdateTMS_ConsignmentBCTI.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentBCTI(ByVal typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolResult As Boolean = False

        Try
            Dim strSQL As String = ""

            'Begin the SQL transaction
            typConnection.dbcConnector.BeginTransaction()

            'Get the SQL To insert the TMS_ConsignmentBCTI here
            strSQL = clsTMS_ConsignmentBCTI.GetSQL_Insert_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI, typConnection)

            bolResult = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolResult = True Then
                bolResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bolResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     MsgBoxStyle.Critical)
                ' Resets the connector's stored error once it has been reported. This is the only
                ' write method here that does so.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bolResult

    End Function

    ''' <summary>
    ''' Builds the INSERT text for one object. Returns an empty string, after reporting, when
    ''' BCTI_Reference is empty.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentBCTI(ByVal typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typTMS_ConsignmentBCTI
                ' The same empty-reference check as the update builder. Both write paths refuse a
                ' row without BCTI_Reference.
                If .BCTI_Reference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         "[BCTI_Reference] cannot be empty.", _
                                                         MsgBoxStyle.Critical)
                    Return strSQL
                End If

                ' ID is not in the column list, so this statement never supplies it. Its value
                ' comes from the table itself.
                strSQL = " INSERT INTO [TMS_ConsignmentBCTI] "
                strSQL &= " ( "
                strSQL &= "  [DebtorID] "
                strSQL &= ", [BCTI_Reference] "
                strSQL &= ", [BCTI_ProposedAmt] "
                strSQL &= ", [BCTI_PaymentAmt] "
                strSQL &= ", [BCTI_InvoiceNo] "
                strSQL &= ", [BCTI_InvoiceDate] "
                strSQL &= ", [BCTI_FileDate] "
                strSQL &= ", [ConsignmentID] "
                strSQL &= ", [ConsignCreditID] "
                strSQL &= ", [Reconciled] "
                strSQL &= " ) "

                strSQL &= " VALUES "
                strSQL &= " ( "
                ' The VALUES order must match the column list above item for item. Inserting or
                ' moving a column in one list without the other shifts every later value into the
                ' wrong column.
                strSQL &= "  " & .DebtorID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BCTI_Reference)
                ' InvariantCulture always uses a period as the decimal separator. For example,
                ' 1234.5 stays "1234.5" instead of "1234,5" under a comma culture, which the
                ' VALUES list would read as two values.
                strSQL &= ", " & .BCTI_ProposedAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .BCTI_PaymentAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BCTI_InvoiceNo)
                ' Dates go through Date2SQL and text goes through Str2SQL on the connector, so
                ' their quoting and format are set there, not here.
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BCTI_InvoiceDate)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BCTI_FileDate)
                strSQL &= ", " & .ConsignmentID
                strSQL &= ", " & .ConsignCreditID
                strSQL &= ", " & CInt(.Reconciled)
                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On an exception the caller receives a call to the LogCriticalError procedure naming
            ' this method in place of the INSERT, and that call is what gets executed.
            strSQL = "EXEC LogCriticalError '" & _
                      System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                             ex, _
                                             MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE text, setting every column except ID, which is used only in the WHERE
    ''' clause to pick the row.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentBCTI(ByVal typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typTMS_ConsignmentBCTI
                ' An empty reference stops the build with "", after reporting, before any SQL is
                ' assembled.
                If .BCTI_Reference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         "[BCTI_Reference] cannot be empty.", _
                                                         MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " UPDATE [TMS_ConsignmentBCTI] "
                strSQL &= " SET "
                strSQL &= "  [DebtorID] = " & .DebtorID
                strSQL &= ", [BCTI_Reference] = " & typConnection.dbcConnector.Str2SQL(.BCTI_Reference)
                ' Formatted with InvariantCulture for the same reason as in the insert builder: a
                ' comma decimal separator would split the value inside the SET list.
                strSQL &= ", [BCTI_ProposedAmt] = " & .BCTI_ProposedAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [BCTI_PaymentAmt] = " & .BCTI_PaymentAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [BCTI_InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.BCTI_InvoiceNo)
                strSQL &= ", [BCTI_InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.BCTI_InvoiceDate)
                strSQL &= ", [BCTI_FileDate] = " & typConnection.dbcConnector.Date2SQL(.BCTI_FileDate)
                strSQL &= ", [ConsignmentID] = " & .ConsignmentID
                strSQL &= ", [ConsignCreditID] = " & .ConsignCreditID
                strSQL &= ", [Reconciled] = " & CInt(.Reconciled)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' Only the row whose ID equals the object's ID is changed. With the ID of a new,
                ' unsaved object, the WHERE clause matches no saved row.
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & _
                      System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                             ex, _
                                             MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only on the object's ID. Every other property of the object is
    ''' ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentBCTI(ByVal typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [TMS_ConsignmentBCTI] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typTMS_ConsignmentBCTI.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & _
                      System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                             ex, _
                                             MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns a SELECT of every column Populate_TMS_ConsignmentBCTIList reads. A column removed
    ''' here makes that method fail when it reads the column by name.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentBCTI(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [DebtorID] "
            strSQL &= ", [BCTI_Reference] "
            strSQL &= ", [BCTI_ProposedAmt] "
            strSQL &= ", [BCTI_PaymentAmt] "
            strSQL &= ", [BCTI_InvoiceNo] "
            strSQL &= ", [BCTI_InvoiceDate] "
            strSQL &= ", [BCTI_FileDate] "
            strSQL &= ", [ConsignmentID] "
            strSQL &= ", [ConsignCreditID] "
            strSQL &= ", [Reconciled] "

            strSQL &= " FROM [TMS_ConsignmentBCTI] "

            ' sCondition is appended as-is straight after the FROM clause, so it must bring its
            ' own leading space and keyword, for example " WHERE [ID] = 7". An empty condition
            ' selects every row.
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & _
                      System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                             ex, _
                                             MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Fetches one row by ID. For 7 it builds " WHERE [ID] = 7", and because that argument is a
    ''' String, the call goes to the search-clause overload below.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBCTI(ByVal lTMS_ConsignmentBCTIID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentBCTI
        Dim typNewTMS_ConsignmentBCTI As New cls_TMS_ConsignmentBCTI

        Try

            typNewTMS_ConsignmentBCTI = GetTMS_ConsignmentBCTI(" WHERE [ID] = " & lTMS_ConsignmentBCTIID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                           MsgBoxStyle.Critical)
        End Try

        Return typNewTMS_ConsignmentBCTI
    End Function

    ''' <summary>
    ''' Runs the search and keeps only the first row returned. No match gives a new blank object. An
    ''' exception escaping GetDataSet or Populate leaves the initial Nothing as the result.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBCTI(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentBCTI
        Dim typNewTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI = Nothing
        Dim lstTMS_ConsignmentBCTI As New List(Of cls_TMS_ConsignmentBCTI)

        Try

            Dim strSql As String = ""
            strSql = GetSQL_TMS_ConsignmentBCTI(typConnection, sSearchClause)

            lstTMS_ConsignmentBCTI = Populate_TMS_ConsignmentBCTIList(typConnection.dbcConnector.GetDataSet(strSql), typConnection)
            ' Extra matching rows are dropped without notice. Callers that need all matches use
            ' GetTMS_ConsignmentBCTIList.
            If lstTMS_ConsignmentBCTI.Count > 0 Then
                typNewTMS_ConsignmentBCTI = lstTMS_ConsignmentBCTI.Item(0)
            Else
                typNewTMS_ConsignmentBCTI = New cls_TMS_ConsignmentBCTI
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                           MsgBoxStyle.Critical)
        End Try

        Return typNewTMS_ConsignmentBCTI
    End Function

    ''' <summary>
    ''' Same query path as the single-row lookup, but returns every matching row. The result is an
    ''' empty list when nothing matches or when an error occurs.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBCTIList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentBCTI)
        Dim lstTMS_ConsignmentBCTI As New List(Of cls_TMS_ConsignmentBCTI)

        Try

            Dim strSql As String = ""
            strSql = GetSQL_TMS_ConsignmentBCTI(typConnection, sSearchClause)

            lstTMS_ConsignmentBCTI = Populate_TMS_ConsignmentBCTIList(typConnection.dbcConnector.GetDataSet(strSql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
        End Try

        Return lstTMS_ConsignmentBCTI
    End Function

    ''' <summary>
    ''' Reports whether another row already uses the given BCTI_Reference. Passing an existing row's
    ''' ID as lExceptID keeps that row from matching itself. With the default 0, only a row whose ID
    ''' is 0 is excluded.
    ''' </summary>
    Public Shared Function IsExist_TMS_ConsignmentBCTI(ByVal sCode As String, _
                                    ByVal typConnection As IConnectionVars, _
                                    Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bolResult As Boolean = False

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_ConsignmentBCTI(typConnection, " WHERE [BCTI_Reference] = " & typConnection.dbcConnector.Str2SQL(sCode) & _
                                                " AND [ID] <> " & lExceptID)

            Dim dtsResult As DataSet
            dtsResult = typConnection.dbcConnector.GetDataSet(strSQL)
            ' The three-way result is turned into a Boolean. A non-empty result (False) means a
            ' duplicate exists, an empty one means it does not, and an error is reported and
            ' counted as no duplicate.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                              typConnection.dbcConnector.GetErrorException, _
                                                              MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                           ex, _
                                         MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, since every Select branch returns directly, so an
        ' exception also counts as no duplicate.
        Return bolResult
    End Function

#End Region
End Class
