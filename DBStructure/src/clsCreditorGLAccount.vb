' Maps rows of the CreditorGLAccount table to cls_CreditorGLAccount objects and builds the SQL
' text that reads, inserts, updates and deletes them. The read functions build a SELECT with
' GetSQL_CreditorGLAccount, run it through typConnection.dbcConnector, and hand each row to one of
' the two Populate_CreditorGLAccount overloads. SaveCreditorGLAccounts replaces a creditor's whole
' set of accounts by deleting every row for that creditor and then inserting each object in its
' CreditorGLAccounts array. Caught errors go to typConnection.chlHandler.Err_Handler, so callers
' get default objects, empty arrays, Nothing or False instead of exceptions.
Imports System.Reflection.MethodBase
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
''' <summary>
''' Holds only Shared functions and no fields; every call receives the connection interface to reach
''' the database connector and the error handler.
''' </summary>
Public Class clsCreditorGLAccount

#Region "Population"
''' <summary>
''' Populate entity object with values from row index
''' </summary>
''' <param name="dtvDataView">[DataView] Dataview to work with</param>
''' <param name="lRow">[long] Index to a row in DataView</param>
''' <returns>A new prefilled object</returns>
Public Shared Function Populate_CreditorGLAccount(ByVal dtvDataView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CreditorGLAccount
    ' The object is created before the Try, so a null view, an empty view or a failed read still
    ' returns an instance whose fields keep the defaults of cls_CreditorGLAccount.
    Dim typCreditorGLAccount As New cls_CreditorGLAccount
    Try
        If dtvDataView Is Nothing Then
            ' A null view is reported with the connector's stored error exception, the same way
            ' GetCreditorGLAccounts treats a null result from GetDataView.
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        ElseIf dtvDataView.Count > 0 Then
            ' lRow is not checked against Count; an index at or past the end throws, the Catch
            ' reports it, and the object comes back still at its defaults.
            With dtvDataView(lRow)
                ' Only the four key columns are read by this overload; the joined account and
                ' location text is filled only by the DataSet overload.
                typCreditorGLAccount.ID = .Item("ID")
                typCreditorGLAccount.CreditorID = .Item("CreditorID")
                typCreditorGLAccount.GLAccountID = .Item("GLAccountID")
                typCreditorGLAccount.GLLocationID = .Item("GLLocationID")
            End With
        End If
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typCreditorGLAccount
End Function

''' <summary>
''' Populate entity object with values from row index
''' </summary>
''' <param name="dtsDataset">[Dataset] Dataset to work with</param>
''' <param name="lRow">[long] Index to a row in the first table</param>
''' <returns>A new prefilled object</returns>
Public Shared Function Populate_CreditorGLAccount(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CreditorGLAccount
    Dim typCreditorGLAccount As New cls_CreditorGLAccount
    Try
        ' An empty dataset leaves the object at its defaults with no report.
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' False from DatasetIsEmpty means the set holds rows, so the row at lRow in the first
            ' table is read.
            Case TrueFalseErrorType.False
                With dtsDataset.Tables(0).Rows(lRow)
                    typCreditorGLAccount.ID = .Item("ID")
                    typCreditorGLAccount.CreditorID = .Item("CreditorID")
                    typCreditorGLAccount.GLAccountID = .Item("GLAccountID")
                    typCreditorGLAccount.GLLocationID = .Item("GLLocationID")
                    ' The joined text columns go through ToString, so a DBNull from an unmatched
                    ' LEFT JOIN becomes an empty string instead of failing the cast.
                    typCreditorGLAccount._GLAccount = .Item("GL_AccountNo").ToString
                    typCreditorGLAccount._GLAccountName = .Item("AccountName").ToString
                    typCreditorGLAccount._GLLocation = .Item("GL_Location").ToString
                    typCreditorGLAccount._GLLocationName = .Item("GL_LocationName").ToString
                End With
            ' Error means the dataset could not be evaluated; the connector's stored exception is
            ' reported and the object keeps its defaults.
            Case TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Case Else
        End Select
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typCreditorGLAccount
End Function
#End Region

#Region "Insert"
''' <summary>
''' Insert a new object into the database
''' </summary>
''' <param name="typCreditorGLAccount">[object] object to insert</param>
''' <param name="typConnection">Connection Interface</param>
''' <returns>True = Success, False = Failed</returns>
Public Shared Function InsertCreditorGLAccount(ByVal typCreditorGLAccount As cls_CreditorGLAccount, ByVal typConnection As IConnectionVars) As Boolean
    ' Starts False, so both a failed execute and a caught exception return False.
    Dim bOK As Boolean = False
    Try
        Dim strSQL As String = ""
        ' If the builder fails it returns an EXEC LogCriticalError statement instead of an INSERT,
        ' and that statement is what gets executed here.
        strSQL = GetSQL_Insert_CreditorGLAccount(typCreditorGLAccount, typConnection)
        ' Uses ExecSQL, whereas SaveCreditorGLAccounts inserts through ExecTransaction.
        If typConnection.dbcConnector.ExecSQL(strSQL) Then
            bOK = True
        Else
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bOK
End Function

''' <summary>
''' Returns SQL query for inserting a new entry
''' </summary>
''' <param name="typCreditorGLAccount">[object] object to insert as query string</param>
''' <param name="typConnection">Connection Interface</param>
''' <returns>A long string with SQL query</returns>
Public Shared Function GetSQL_Insert_CreditorGLAccount(ByVal typCreditorGLAccount As cls_CreditorGLAccount, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
        With typCreditorGLAccount
            ' ID is not in the column list, so the new row's ID comes from the database and the
            ' object's ID is not set by this insert.
            strSQL = " INSERT INTO [CreditorGLAccount] "
            strSQL += " ( "
            strSQL += "  [CreditorID] "
            strSQL += ", [GLAccountID] "
            strSQL += ", [GLLocationID] "
            strSQL += " ) "
            strSQL += " VALUES "
            strSQL += " ( "
            ' The three IDs are appended as bare numbers; CreditorID 12, GLAccountID 340 and
            ' GLLocationID 7 give a VALUES part of "(  12, 340, 7 )".
            strSQL += "  " & .CreditorID
            strSQL += ", " & .GLAccountID
            strSQL += ", " & .GLLocationID
            strSQL += " ) "
        End With
    Catch ex As Exception
        ' On failure the text becomes a call to LogCriticalError naming this method, so a caller
        ' that executes the result runs the logging procedure instead of the insert.
        strSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strSQL
End Function
#End Region

#Region "Update"
''' <summary>
''' Return SQL update query
''' </summary>
''' <param name="typCreditorGLAccount">An initiated object</param>
''' <param name="typConnection">Connection Interface</param>
''' <returns>A long string with SQL query</returns>
Public Shared Function GetSQL_Update_CreditorGLAccount(ByVal typCreditorGLAccount As cls_CreditorGLAccount, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try

        With typCreditorGLAccount
            ' Rows are matched by the object's ID, so the object must carry the ID of an existing
            ' row; ID 5 ends the text with "[ID]  = 5".
            strSQL = " UPDATE [CreditorGLAccount] "
            strSQL += " SET "
            strSQL += " [CreditorID] = " & .CreditorID & ", "
            strSQL += " [GLAccountID] = " & .GLAccountID & ", "
            strSQL += " [GLLocationID] = " & .GLLocationID & " "
            strSQL += " WHERE "
            strSQL += " [ID] "
            strSQL += " = "
            strSQL += .ID.ToString
        End With

    Catch ex As Exception
        strSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strSQL
End Function
#End Region

#Region "Get"
''' <summary>
''' Returns a nice complete select statement for object
''' </summary>
''' <param name="typConnection">Connection Interface</param>
''' <returns>A long string with the SQL query</returns>
Public Shared Function GetSQL_CreditorGLAccount(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim strSQL As String = ""
    Try
        ' Each piece ends in vbNewLine, so the appended sCondition starts on its own line and
        ' needs its own keyword, as in the " WHERE CreditorID = 12" passed by
        ' GetCreditorGLAccounts.
        strSQL = " SELECT " & vbNewLine
        strSQL += "  [CreditorGLAccount].[ID] " & vbNewLine
        strSQL += ", [CreditorGLAccount].[CreditorID] " & vbNewLine
        strSQL += ", [CreditorGLAccount].[GLAccountID] " & vbNewLine
        strSQL += ", [CreditorGLAccount].[GLLocationID] " & vbNewLine
        strSQL += ", [FMS_GL_Account].[GL_AccountNo] " & vbNewLine
        ' The last argument of each GetSQL_MLField call is the column name that the DataSet
        ' overload of Populate_CreditorGLAccount reads back.
        strSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("AccountName", "FMS_Account", "FMS_Account_ML", "AccountName") & vbNewLine
        strSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location") & vbNewLine
        strSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("Description", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_LocationName") & vbNewLine
        strSQL += " FROM [CreditorGLAccount] " & vbNewLine
        strSQL += " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [CreditorGLAccount].[GLAccountID] " & vbNewLine
        strSQL += " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] " & vbNewLine
        ' Each translation table is matched on the parent ID and the handler's current language,
        ' so names come in that language, and a missing translation leaves them null because of
        ' the LEFT JOIN.
        strSQL += " LEFT JOIN [FMS_Account_ML] ON ([FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
        strSQL += " LEFT JOIN [FMS_GL_Location] ON [CreditorGLAccount].[GLLocationID] = [FMS_GL_Location].[ID] " & vbNewLine
        strSQL += " LEFT JOIN [FMS_GL_Location_ML] ON ([FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
        strSQL += sCondition & vbNewLine

    Catch ex As Exception
        strSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strSQL
End Function

''' <summary>
''' Returns SQL query for deleting all accounts of a creditor
''' </summary>
''' <param name="lCreditorID">ID of the creditor</param>
Public Shared Function GetSQL_Delete_CreditorGLAccount(ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
        ' Removes every account row of the creditor, not a single row; SaveCreditorGLAccounts runs
        ' it before inserting the current set again.
        sSQL = " DELETE FROM CreditorGLAccount WHERE CreditorID = " & lCreditorID
    Catch ex As Exception
        sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
End Function

''' <summary>
''' Get CreditorGLAccount
''' </summary>
Public Shared Function GetCreditorGLAccount(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_CreditorGLAccount
    Dim typCreditorGLAccount As New cls_CreditorGLAccount
    Try
        Dim strSQL As String = ""
        ' sSearchClause becomes the tail of the SELECT, and only row 0 of the result is mapped, so
        ' a clause that matches several rows yields whichever row the database returns first.
        strSQL = GetSQL_CreditorGLAccount(typConnection, sSearchClause)
        typCreditorGLAccount = Populate_CreditorGLAccount(typConnection.dbcConnector.GetDataView(strSQL), typConnection, 0)
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typCreditorGLAccount
End Function

''' <summary>
''' Gets the CreditorGLAccount connected to a PurchaseCreditor
''' </summary>
''' <param name="typCreditor">Creditor to add the accounts to</param>
''' <returns>DataView containing all CreditorGLAccounts</returns>
Public Shared Function GetCreditorGLAccounts(ByVal typCreditor As cls_Creditor, ByVal typConnection As IConnectionVars) As DataView
    Dim dtvDataView As DataView = Nothing
    Try
        Dim strSQL As String = ""
        Dim lRow As Integer
        Dim typCreditorGLAccount As cls_CreditorGLAccount
        ' The creditor's array is reset to empty first, so after a failed query the creditor holds
        ' no accounts rather than stale ones.
        typCreditor.CreditorGLAccounts = New cls_CreditorGLAccount() {}
        strSQL = GetSQL_CreditorGLAccount(typConnection, " WHERE CreditorID = " & typCreditor.ID)
        dtvDataView = typConnection.dbcConnector.GetDataView(strSQL)
        If dtvDataView Is Nothing Then
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Else
            gcmlFunction.SetDefault(dtvDataView.Table.DataSet, "")
            ' With zero rows this is ReDim to -1, which gives an empty array, and the loop from 0
            ' To -1 does not run.
            ReDim typCreditor.CreditorGLAccounts(dtvDataView.Count - 1)
            For lRow = 0 To dtvDataView.Count - 1
                ' The DataView overload only fills the four key fields, so objects loaded here
                ' carry no account or location text.
                typCreditorGLAccount = Populate_CreditorGLAccount(dtvDataView, typConnection, lRow)
                typCreditor.CreditorGLAccounts(lRow) = typCreditorGLAccount
            Next
        End If
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    ' Returns the view as well as filling typCreditor.CreditorGLAccounts; it is Nothing when the
    ' query failed.
    Return dtvDataView
End Function

Public Shared Function GetCreditorGLAccounts(ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars) As cls_CreditorGLAccount()
    ' Starts as an empty array, so an empty result or a failure returns zero elements rather than
    ' Nothing.
    Dim typCreditorGLAccounts() As cls_CreditorGLAccount = {}
    Try
        Dim strSQL As String = ""
        Dim lRow As Integer

        strSQL = GetSQL_CreditorGLAccount(typConnection, " WHERE CreditorID = " & lCreditorID)
        Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Case TrueFalseErrorType.False
                Dim dtbDatatable As DataTable = dtsDataset.Tables(0)
                ' Sizes the array to the row count; three rows give indexes 0 to 2.
                ReDim Preserve typCreditorGLAccounts(dtbDatatable.Rows.Count - 1)
                For lRow = 0 To dtbDatatable.Rows.Count - 1
                    ' Uses the DataSet overload, so unlike the cls_Creditor overload these objects
                    ' also get the joined account and location text.
                    typCreditorGLAccounts(lRow) = Populate_CreditorGLAccount(dtsDataset, typConnection, lRow)
                Next
                dtbDatatable = Nothing
            Case TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Case Else
        End Select

    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typCreditorGLAccounts
End Function

#End Region

#Region "Save"
''' <summary>
''' The delete and each insert are separate ExecTransaction calls, and nothing here undoes the
''' delete or earlier inserts when a later insert fails.
''' </summary>
Public Shared Function SaveCreditorGLAccounts(ByVal typCreditor As cls_Creditor, ByVal typConnection As IConnectionVars) As Boolean
    Dim bOK As Boolean = True
    Try
        Dim strSQL As String = ""
        Dim lRow As Integer
        strSQL = GetSQL_Delete_CreditorGLAccount(typCreditor.ID, typConnection)
        bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
        If Not bOK Then
            Return bOK
        End If
        ' A null array counts as no accounts; the rows are already deleted, so the creditor ends
        ' with none and True is returned, the same result an empty array gives through the loop.
        If typCreditor.CreditorGLAccounts Is Nothing Then
            Return True
        End If
        For lRow = 0 To typCreditor.CreditorGLAccounts.Length - 1
            ' Each object's CreditorID is overwritten with the creditor's ID before its insert,
            ' which also changes the caller's objects.
            typCreditor.CreditorGLAccounts(lRow).CreditorID = typCreditor.ID
            strSQL = GetSQL_Insert_CreditorGLAccount(typCreditor.CreditorGLAccounts(lRow), typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bOK Then
                ' Stops at the first failed insert and returns False without passing the failure
                ' to Err_Handler.
                Exit For
            End If
        Next
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        bOK = False
    End Try
    Return bOK
End Function
#End Region


End Class
