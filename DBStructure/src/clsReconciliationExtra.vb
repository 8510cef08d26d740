' Maps rows of the FMS_ReconciliationExtra table to cls_FMS_ReconciliationExtra objects and builds
' the SQL text used to read, insert, update, re-status and delete them. To read,
' GetFMS_ReconciliationExtra turns an ID into a WHERE clause, the string overload wraps it in the
' SELECT from GetSQL_FMS_ReconciliationExtra, fetches a DataSet through typConnection.dbcConnector
' and hands it to Populate_FMS_ReconciliationExtra. Insert and update ask the matching GetSQL_
' builder for text and run it with ExecSQL, and insert then writes the new identity back into the
' passed object. Exceptions and connector failures are reported through
' typConnection.chlHandler.Err_Handler instead of being thrown, so callers see a blank object,
' False or a string instead.
Option Explicit On
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
''' <summary>
''' Every working member is Shared, so callers use the class name and never need the empty
''' constructor; all database access goes through the IConnectionVars passed in.
''' </summary>
Public Class clsReconciliationExtra
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Copies one DataRow into a new object, returning a blank object when the DataSet is empty.
    ''' DatasetIsEmpty is three-valued: False fills the object, Error reports the connector's
    ''' exception, and True falls through with nothing set. lRow defaults to the first row; an index
    ''' past the last row throws, is reported by the Catch, and the blank object is still returned.
    ''' </summary>
    Friend Shared Function Populate_FMS_ReconciliationExtra(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_ReconciliationExtra
        Dim typFMS_ReconciliationExtra As New cls_FMS_ReconciliationExtra
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Columns are read by name, so each one must be in the SELECT built by
                    ' GetSQL_FMS_ReconciliationExtra or Item throws and the rest of the fields
                    ' stay unset.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFMS_ReconciliationExtra.ID = .Item("ID")
                        typFMS_ReconciliationExtra.BankAccountID = .Item("BankAccountID")
                        typFMS_ReconciliationExtra.TypeID = .Item("TypeID")
                        ' TranDate is the only non-text column guarded against DBNull; a null date
                        ' leaves the property at its default instead of failing the conversion.
                        If Not IsDBNull(.Item("TranDate")) Then typFMS_ReconciliationExtra.TranDate = .Item("TranDate")
                        typFMS_ReconciliationExtra.ReconciliatedFlag = .Item("ReconciliatedFlag")
                        typFMS_ReconciliationExtra.GLAccountID = .Item("GLAccountID")
                        typFMS_ReconciliationExtra.GLLocationID = .Item("GLLocationID")
                        typFMS_ReconciliationExtra.Amount = .Item("Amount")
                        typFMS_ReconciliationExtra.TaxAmount = .Item("TaxAmount")
                        typFMS_ReconciliationExtra.TaxRate = .Item("TaxRate")
                        ' ToString turns a DBNull text column into an empty string, so text
                        ' columns never fail here.
                        typFMS_ReconciliationExtra.Description = .Item("Description").ToString
                        typFMS_ReconciliationExtra.StatusID = .Item("StatusID")
                        typFMS_ReconciliationExtra.GLPeriodID = .Item("GLPeriodID")
                        typFMS_ReconciliationExtra.DocNumber = .Item("DocNumber").ToString
                        typFMS_ReconciliationExtra.RefCode = .Item("RefCode").ToString
                        typFMS_ReconciliationExtra.RefName = .Item("RefName").ToString
                        typFMS_ReconciliationExtra.ABN = .Item("ABN").ToString
                        typFMS_ReconciliationExtra.CompBranch = .Item("CompBranch").ToString
                        typFMS_ReconciliationExtra.BAS_CategoryID = .Item("BAS_CategoryID")
                        typFMS_ReconciliationExtra.BasGSTFreeAmount = .Item("BasGSTFreeAmount")
                        typFMS_ReconciliationExtra.BankReconciliationID = .Item("BankReconciliationID")
                    End With
                ' The Error case reports the connector's stored exception; the object returned is
                ' still blank.
                Case LANTAVIA.Enums.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached on success and on every failure path, so callers cannot tell a missing row from
        ' an error by the result alone.
        Return typFMS_ReconciliationExtra
    End Function
    ''' <summary>
    ''' Writes every column of an existing row, chosen by the object's ID, and returns True only
    ''' when ExecSQL succeeds. The object must already carry the ID it got from Populate or from
    ''' InsertFMS_ReconciliationExtra.
    ''' </summary>
    Friend Shared Function UpdateFMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As IConnectionVars) As Boolean
        UpdateFMS_ReconciliationExtra = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_ReconciliationExtra(typFMS_ReconciliationExtra, typConnection)
            ' A False from ExecSQL is reported with the connector's own exception, since no .NET
            ' exception reaches the Catch in that case.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then UpdateFMS_ReconciliationExtra = True Else typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Inserts the object as a new row and, on success, stores the database-generated key in its
    ''' ID, so the caller's object is changed in place. Returns False with the error reported if the
    ''' statement fails.
    ''' </summary>
    Friend Shared Function InsertFMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As IConnectionVars) As Boolean
        InsertFMS_ReconciliationExtra = False
        Try
            Dim sSQL As String = ""
            ' No sSQL_BankRecID is passed, so the insert uses the object's own
            ' BankReconciliationID value.
            sSQL = GetSQL_Insert_FMS_ReconciliationExtra(typFMS_ReconciliationExtra, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                ' Identity is read straight after the insert succeeds, so the ID belongs to the
                ' row just added; without it the object would keep its old ID and a later update
                ' would target the wrong row.
                typFMS_ReconciliationExtra.ID = typConnection.dbcConnector.Identity
                InsertFMS_ReconciliationExtra = True
            Else : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds an INSERT naming 20 columns, leaving ID to the database. The column list and the
    ''' VALUES list are separate runs of lines and must stay in the same order and count; adding a
    ''' column means adding it to both. Text goes through Str2SQL and the date through Date2SQL,
    ''' while numeric and flag fields are concatenated as they are. If an exception occurs, the
    ''' handler is called and the text built so far is returned.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As IConnectionVars, Optional ByVal sSQL_BankRecID As String = "") As String
        GetSQL_Insert_FMS_ReconciliationExtra = ""
        Try
            With typFMS_ReconciliationExtra
                GetSQL_Insert_FMS_ReconciliationExtra = " INSERT INTO [FMS_ReconciliationExtra] "
                GetSQL_Insert_FMS_ReconciliationExtra &= " ( "
                GetSQL_Insert_FMS_ReconciliationExtra &= "  [BankAccountID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [TypeID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [TranDate] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [ReconciliatedFlag] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [GLAccountID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [GLLocationID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [Amount] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [TaxAmount] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [TaxRate] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [Description] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [StatusID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [GLPeriodID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [DocNumber] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [RefCode] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [RefName] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [ABN] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [CompBranch] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [BAS_CategoryID] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [BasGSTFreeAmount] "
                GetSQL_Insert_FMS_ReconciliationExtra &= ", [BankReconciliationID] "

                GetSQL_Insert_FMS_ReconciliationExtra &= " ) "
                GetSQL_Insert_FMS_ReconciliationExtra &= " VALUES "
                GetSQL_Insert_FMS_ReconciliationExtra &= " ( "
                GetSQL_Insert_FMS_ReconciliationExtra &= "  " & .BankAccountID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .TypeID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .ReconciliatedFlag
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .GLAccountID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .GLLocationID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .Amount
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .TaxAmount
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .TaxRate
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .StatusID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .GLPeriodID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Str2SQL(.DocNumber)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Str2SQL(.ABN)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .BAS_CategoryID
                GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .BasGSTFreeAmount
                ' A non-empty sSQL_BankRecID is inserted verbatim in place of the object's
                ' BankReconciliationID, so the caller can supply any SQL expression evaluated by
                ' the server instead of a value known now.
                If sSQL_BankRecID <> "" Then
                    GetSQL_Insert_FMS_ReconciliationExtra &= ", " & sSQL_BankRecID
                Else
                    GetSQL_Insert_FMS_ReconciliationExtra &= ", " & .BankReconciliationID
                End If

                GetSQL_Insert_FMS_ReconciliationExtra &= " ) "
            End With
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds an UPDATE that sets all 20 non-key columns from the object, with the same formatting
    ''' as the insert, and keys it on ID. Unlike the insert, it offers no override for
    ''' BankReconciliationID.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_FMS_ReconciliationExtra = ""
        Try
            With typFMS_ReconciliationExtra
                GetSQL_Update_FMS_ReconciliationExtra = " UPDATE [FMS_ReconciliationExtra] "
                GetSQL_Update_FMS_ReconciliationExtra &= " SET "
                GetSQL_Update_FMS_ReconciliationExtra &= "  [BankAccountID] = " & .BankAccountID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [TypeID] = " & .TypeID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [TranDate] = " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [ReconciliatedFlag] = " & .ReconciliatedFlag
                GetSQL_Update_FMS_ReconciliationExtra &= ", [GLAccountID] = " & .GLAccountID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [GLLocationID] = " & .GLLocationID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [Amount] = " & .Amount
                GetSQL_Update_FMS_ReconciliationExtra &= ", [TaxAmount] = " & .TaxAmount
                GetSQL_Update_FMS_ReconciliationExtra &= ", [TaxRate] = " & .TaxRate
                GetSQL_Update_FMS_ReconciliationExtra &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [StatusID] = " & .StatusID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [GLPeriodID] = " & .GLPeriodID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [DocNumber] = " & typConnection.dbcConnector.Str2SQL(.DocNumber)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Update_FMS_ReconciliationExtra &= ", [BAS_CategoryID] = " & .BAS_CategoryID
                GetSQL_Update_FMS_ReconciliationExtra &= ", [BasGSTFreeAmount] = " & .BasGSTFreeAmount
                GetSQL_Update_FMS_ReconciliationExtra &= ", [BankReconciliationID] = " & .BankReconciliationID
                ' The WHERE is built from separate pieces; for an ID of 42 the tail reads " WHERE
                ' [ID]  = 42".
                GetSQL_Update_FMS_ReconciliationExtra &= " WHERE "
                GetSQL_Update_FMS_ReconciliationExtra &= " [ID] "
                GetSQL_Update_FMS_ReconciliationExtra &= " = "
                GetSQL_Update_FMS_ReconciliationExtra &= .ID
            End With
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a SELECT of ID plus the 20 data columns, which is the column set
    ''' Populate_FMS_ReconciliationExtra reads by name. sCondition is appended verbatim after FROM,
    ''' whose text already ends in a space: " WHERE [ID] = 5" gives "... FROM
    ''' [FMS_ReconciliationExtra]  WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_ReconciliationExtra(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_ReconciliationExtra = ""
        Try
            GetSQL_FMS_ReconciliationExtra = " SELECT "
            GetSQL_FMS_ReconciliationExtra &= "  [ID] "
            GetSQL_FMS_ReconciliationExtra &= ", [BankAccountID] "
            GetSQL_FMS_ReconciliationExtra &= ", [TypeID] "
            GetSQL_FMS_ReconciliationExtra &= ", [TranDate] "
            GetSQL_FMS_ReconciliationExtra &= ", [ReconciliatedFlag] "
            GetSQL_FMS_ReconciliationExtra &= ", [GLAccountID] "
            GetSQL_FMS_ReconciliationExtra &= ", [GLLocationID] "
            GetSQL_FMS_ReconciliationExtra &= ", [Amount] "
            GetSQL_FMS_ReconciliationExtra &= ", [TaxAmount] "
            GetSQL_FMS_ReconciliationExtra &= ", [TaxRate] "
            GetSQL_FMS_ReconciliationExtra &= ", [Description] "
            GetSQL_FMS_ReconciliationExtra &= ", [StatusID] "
            GetSQL_FMS_ReconciliationExtra &= ", [GLPeriodID] "
            GetSQL_FMS_ReconciliationExtra &= ", [DocNumber] "
            GetSQL_FMS_ReconciliationExtra &= ", [RefCode] "
            GetSQL_FMS_ReconciliationExtra &= ", [RefName] "
            GetSQL_FMS_ReconciliationExtra &= ", [ABN] "
            GetSQL_FMS_ReconciliationExtra &= ", [CompBranch] "
            GetSQL_FMS_ReconciliationExtra &= ", [BAS_CategoryID] "
            GetSQL_FMS_ReconciliationExtra &= ", [BasGSTFreeAmount] "
            GetSQL_FMS_ReconciliationExtra &= ", [BankReconciliationID] "
            GetSQL_FMS_ReconciliationExtra &= " FROM [FMS_ReconciliationExtra] "
            GetSQL_FMS_ReconciliationExtra &= sCondition
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns a two-statement batch, separated by a newline, that removes the extra items of one
    ''' bank reconciliation and their BAS detail rows. Both statements find their targets through
    ''' FMS_BankReconciliation_Detail rows for lBankReconciliationID, and neither deletes those
    ''' detail rows. The batch must therefore run while the detail rows still exist; if they are
    ''' removed first, both statements match nothing.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_ReconciliationExtra(ByVal lBankReconciliationID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_FMS_ReconciliationExtra = ""
        Try
            ' Runs before the clsBankRecVariables type IDs below are read, so the document type
            ' and reference type used in both statements are set for this connection.
            clsBankRecVariables.Initialise(typConnection)
            ' BAS Detail
            GetSQL_Delete_FMS_ReconciliationExtra = " DELETE [FMS_BAS_Detail] "
            ' Limits the BAS delete to rows whose document type is the extra-item type, so BAS
            ' rows of other documents that share a DocID are kept.
            GetSQL_Delete_FMS_ReconciliationExtra &= " WHERE [DocTypeID] = " & clsBankRecVariables.ExtraItemBASDocumentTypeID
            GetSQL_Delete_FMS_ReconciliationExtra &= " AND   [DocID] IN(SELECT BRD.ReferenceID FROM  "
            GetSQL_Delete_FMS_ReconciliationExtra &= " FMS_BankReconciliation_Detail AS [BRD] "
            ' The subquery yields the ReferenceIDs of detail rows of this reconciliation that
            ' point at reconciliation extras, which are the same IDs the second statement deletes.
            GetSQL_Delete_FMS_ReconciliationExtra &= " WHERE BRD.BankReconciliationID = " & lBankReconciliationID & " AND ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
            GetSQL_Delete_FMS_ReconciliationExtra &= ") " & vbNewLine
            'RECONCILIATION EXTRA
            GetSQL_Delete_FMS_ReconciliationExtra &= "DELETE [RE] "
            GetSQL_Delete_FMS_ReconciliationExtra &= " FROM "
            GetSQL_Delete_FMS_ReconciliationExtra &= " FMS_BankReconciliation_Detail AS [BRD] "
            GetSQL_Delete_FMS_ReconciliationExtra &= " INNER JOIN "
            GetSQL_Delete_FMS_ReconciliationExtra &= " FMS_ReconciliationExtra AS [RE]"
            ' Joining on ReferenceTypeID as well as ReferenceID stops a detail row that points at
            ' another record type with the same numeric ID from deleting an unrelated extra.
            GetSQL_Delete_FMS_ReconciliationExtra &= " ON ( BRD.ReferenceID = RE.ID AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID & ") " & vbNewLine
            ' Only extras linked to this reconciliation are removed; an extra with no detail row
            ' is never matched.
            GetSQL_Delete_FMS_ReconciliationExtra &= " WHERE BRD.BankReconciliationID = " & lBankReconciliationID & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds, but does not run, an UPDATE of StatusID for one row; the caller executes it. For ID
    ''' 12 and status 3 it gives " UPDATE FMS_ReconciliationExtra  SET StatusID = 3 WHERE ID = 12".
    ''' </summary>
    Public Shared Function GetSQL_UpdateStatus(ByVal lReconciliationExtraID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_UpdateStatus = ""
        Try
            GetSQL_UpdateStatus = " UPDATE FMS_ReconciliationExtra "
            GetSQL_UpdateStatus &= " SET StatusID = " & lStatusID
            GetSQL_UpdateStatus &= " WHERE ID = " & lReconciliationExtraID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by primary key by turning the ID into a search clause and delegating to the
    ''' string overload. For an ID of 7 the clause is " WHERE [ID] = 7". A missing ID or any failure
    ''' gives a blank object, not Nothing.
    ''' </summary>
    Public Shared Function GetFMS_ReconciliationExtra(ByVal lFMS_ReconciliationExtraID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_ReconciliationExtra
        GetFMS_ReconciliationExtra = New cls_FMS_ReconciliationExtra
        Try
            ' The string argument selects the overload below; the Long ID is converted into the
            ' clause text before the call.
            GetFMS_ReconciliationExtra = GetFMS_ReconciliationExtra(" WHERE [ID] = " & lFMS_ReconciliationExtraID, typConnection)
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs the standard SELECT with the given clause appended and returns the first row only. A
    ''' clause matching several rows still returns just one, and which one is not fixed unless the
    ''' clause orders them. No match gives the blank object Populate returns for an empty DataSet.
    ''' </summary>
    Friend Shared Function GetFMS_ReconciliationExtra(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_ReconciliationExtra
        GetFMS_ReconciliationExtra = New cls_FMS_ReconciliationExtra
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_ReconciliationExtra(typConnection, sSearchClause)
            ' Row 0 is requested explicitly; any further rows in the DataSet are ignored.
            GetFMS_ReconciliationExtra = Populate_FMS_ReconciliationExtra(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
