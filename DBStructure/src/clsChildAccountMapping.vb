' Loads, saves and deletes mappings between a child company's accounts and accounts in the main
' database, and builds the SQL text for the ChildAccountMapping table. Reads go through
' GetSQL_ChildAccountMapping and then Populate_ChildAccountMapping, which keeps the loaded
' AccountID as _OrigAccountID. SaveChildAccountMapping compares AccountID with _OrigAccountID to
' decide what to change in the child database and what to report by mail. Writes built by the
' GetSQL_* helpers run through the main connection held in IConnectionVars. The *FromChild methods
' run on a connector the caller passes in and leave the commit to that caller.
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Shared helpers only; no instance state is kept between calls.
''' </summary>
Public Class clsChildAccountMapping

    ''' <summary>
    ''' Reads row lRow of the view, which is 0 by default. If lRow is at or past the row count, it
    ''' returns a blank object without reporting an error.
    ''' </summary>
    Public Shared Function Populate_ChildAccountMapping(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_ChildAccountMapping
        Dim typReturn As New cls_ChildAccountMapping

        Try
            ' A view without a table happens when GetChildAccountMapping got an error result and
            ' kept its parameterless DataView. The connector's last error is reported, and the
            ' blank object is returned.
            If (dtvView Is Nothing OrElse dtvView.Table Is Nothing) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                If dtvView.Count > lRow Then
                    With dtvView.Item(CInt(lRow))

                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.CompanyChildID = CLng(.Item("CompanyChildID"))
                        typReturn.ChildAccountID = CLng(.Item("ChildAccountID"))
                        typReturn.ChildAccountCode = .Item("ChildAccountCode").ToString
                        typReturn.ChildAccountDesc = .Item("ChildAccountDesc").ToString
                        typReturn.AccountID = CLng(.Item("AccountID"))
                        typReturn.LastUserID = CLng(.Item("LastUserID"))
                        ' A null LastUpdated leaves the property at its default value, because
                        ' CDate cannot convert DBNull.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typReturn.LastUpdated = CDate(.Item("LastUpdated"))
                        End If

                        ' OrigAccountID is AccountID selected a second time under an alias in
                        ' GetSQL_ChildAccountMapping. Keeping it lets SaveChildAccountMapping and
                        ' SendChildEmail tell which mappings the user changed.
                        typReturn._OrigAccountID = CLng(.Item("OrigAccountID"))
                    End With
                End If
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Runs one UPDATE by ID outside any transaction. A False result from ExecSQL is reported
    ''' through the handler and returned.
    ''' </summary>
    Public Shared Function UpdateChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_ChildAccountMapping(typChildAccountMapping, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same pattern as UpdateChildAccountMapping, but it runs an INSERT built by
    ''' GetSQL_Insert_ChildAccountMapping.
    ''' </summary>
    Public Shared Function InsertChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_ChildAccountMapping(typChildAccountMapping, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Saves every mapping in the main database and clears RequiresApproval on each remapped
    ''' account in the child database. Both run in their own transactions, so a failure rolls back
    ''' the work on both sides. With an empty list, bReturn stays False, both transactions are
    ''' rolled back and False is returned.
    ''' </summary>
    Public Shared Function SaveChildAccountMapping(ByVal typCompanyChild As cls_CompanyChild, ByVal lstAccountMappings As List(Of cls_ChildAccountMapping), ByVal typConnection As IConnectionVars) As Boolean
        Dim typChildDatabase As New SQLServer

        Try
            Dim sSQL As String = ""
            Dim iCount As Integer
            Dim bReturn As Boolean

            Dim sPass As String = ""
            ' The stored child password is encrypted. Decrypt changes sPass in place before it is
            ' used to open the connection.
            Dim cEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")
            With typCompanyChild
                sPass = .Password
                cEncryption.Decrypt(sPass)
                ' A child database that cannot be reached stops the save before anything is
                ' written. The message goes to the user as a warning, not as a critical error.
                If Not typChildDatabase.OpenConnection(.IPAddress, CStr(.PortNumber), .DatabaseName, .UserName, sPass, "") Then
                    Call typConnection.chlHandler.MLMsg_Handler("clsChildAccountMapping", MsgBoxStyle.Exclamation, typChildDatabase.GetErrorException().Message)
                    Return False
                End If
                If Not typChildDatabase.BeginTransaction() Then
                    typChildDatabase.CloseDatabase()
                    Return False
                End If
            End With

            ' The child transaction is opened first, so a failure here must roll it back and close
            ' the child connection.
            If Not typConnection.dbcConnector.BeginTransaction Then
                typChildDatabase.RollbackTransaction()
                typChildDatabase.CloseDatabase()
                Return False
            End If

            For iCount = 0 To lstAccountMappings.Count - 1
                sSQL = GetSQL_Update_ChildAccountMapping(lstAccountMappings.Item(iCount), typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bReturn = False Then
                    Exit For
                End If
                With lstAccountMappings.Item(iCount)
                    ' Only remapped rows touch the child database. For example, Orig 7 changed to
                    ' AccountID 9 sets RequiresApproval = 0 on the child's FMS_Account row whose
                    ' ID is the mapping's ChildAccountID.
                    If bReturn And (.AccountID <> ._OrigAccountID) Then
                        sSQL = "UPDATE FMS_Account SET RequiresApproval = 0 WHERE ID = " & .ChildAccountID
                        bReturn = typChildDatabase.ExecTransaction(sSQL)
                        If bReturn = False Then
                            Exit For
                        End If
                    End If
                End With

            Next

            ' The main transaction commits first. The child transaction commits only if that
            ' succeeded, and any False result leads to a rollback of both.
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If bReturn Then
                bReturn = typChildDatabase.CommitTransaction()
            End If
            If bReturn = False Then
                typChildDatabase.RollbackTransaction()
                typConnection.dbcConnector.RollbackTransaction()
                ' The handler is called only when the main connector holds an error. A failure
                ' that came only from the child connection is not reported here.
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If
            typChildDatabase.CloseDatabase()
            ' The mail is sent after the child connection closes, whether or not the save
            ' succeeded.
            SendChildEmail(typCompanyChild, lstAccountMappings, typConnection)
            Return bReturn
        Catch e As Exception
            ' Any exception, including one raised before the transactions began, rolls back both
            ' connections and closes the child database.
            typChildDatabase.RollbackTransaction()
            typChildDatabase.CloseDatabase()
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a notice listing accounts that had no mapping (_OrigAccountID = 0) and now have one.
    ''' No mail is sent when there are none.
    ''' </summary>
    Private Shared Sub SendChildEmail(ByVal typChild As cls_CompanyChild, ByVal lstAccountMappings As List(Of cls_ChildAccountMapping), ByVal typConnection As IConnectionVars)
        Try
            Dim sEmailBody As String = ""
            Dim sEmailTitle As String = ""
            Dim sAccountChanged As String = ""

            For iCount As Integer = 0 To lstAccountMappings.Count - 1
                With lstAccountMappings.Item(iCount)
                    ' For example, a mapping changed from 0 to 15 is listed, while one changed
                    ' from 7 to 9 is not, since it was already mapped. Each listed line is
                    ' tab-indented as "code - desc".
                    If ._OrigAccountID = 0 And .AccountID > 0 Then
                        sAccountChanged &= vbTab & .ChildAccountCode & " - " & .ChildAccountDesc & vbCrLf
                    End If
                End With
            Next
            If sAccountChanged = "" Then
                Exit Sub
            End If

            ' Both texts come from multilingual message templates. The account list fills the
            ' body, and the child's CompanyCode fills the subject.
            sEmailBody = typConnection.chlHandler.GetMLMessage("AccountMappedEmailMessage", sAccountChanged)
            sEmailTitle = typConnection.chlHandler.GetMLMessage("AccountMappedEmailSubject", typChild.CompanyCode)
            clsCompanyChild.SendChildMail(typChild, sEmailTitle, sEmailBody, typConnection)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Upserts one mapping keyed by CompanyChildID plus ChildAccountID in a single T-SQL batch. A
    ''' new pair is inserted with all its columns. An existing pair has only its code and
    ''' description refreshed, so its AccountID and LastUserID are kept.
    ''' </summary>
    Public Shared Function SaveChildAccountMappingFromChild(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal dbcConnector As IDatabaseInterface, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            With typChildAccountMapping
                sSQL = " IF NOT EXISTS(SELECT ID FROM ChildAccountMapping WHERE CompanyChildID = " & .CompanyChildID
                sSQL &= " AND ChildAccountID = " & .ChildAccountID & " ) " & vbCrLf
                sSQL &= " BEGIN " & vbCrLf
                ' The INSERT text is quoted through typConnection.dbcConnector, while the UPDATE
                ' branch below quotes through the dbcConnector passed in.
                sSQL &= GetSQL_Insert_ChildAccountMapping(typChildAccountMapping, typConnection) & vbCrLf
                sSQL &= " END ELSE "
                sSQL &= " BEGIN " & vbCrLf
                sSQL &= "   UPDATE ChildAccountMapping SET ChildAccountCode = " & dbcConnector.Str2SQL(.ChildAccountCode)
                sSQL &= "   , ChildAccountDesc = " & dbcConnector.Str2SQL(.ChildAccountDesc)
                sSQL &= "   WHERE CompanyChildID = " & .CompanyChildID & " AND ChildAccountID = " & .ChildAccountID & vbCrLf
                sSQL &= " END "
            End With

            ' ExecTransaction does not commit; the caller decides when to commit or roll back
            ' dbcConnector.
            bReturn = dbcConnector.ExecTransaction(sSQL)

        Catch e As Exception
            dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Deletes by the CompanyChildID and ChildAccountID pair, not by ID, so the mapping's ID does
    ''' not need to be known. False is returned when ExecTransaction fails or an exception is
    ''' raised.
    ''' </summary>
    Public Shared Function DeleteChildAccountMappingFromChild(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal dbcConnector As IDatabaseInterface, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            With typChildAccountMapping
                sSQL = " DELETE FROM ChildAccountMapping WHERE CompanyChildID = " & .CompanyChildID
                sSQL &= " AND ChildAccountID = " & .ChildAccountID
            End With

            Return dbcConnector.ExecTransaction(sSQL)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' ID is left out of the column list, and LastUpdated is set by the server through getdate(),
    ''' not from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typChildAccountMapping
                sSQL = " INSERT INTO [ChildAccountMapping] "
                sSQL += " ( "
                sSQL += "  [CompanyChildID] "
                sSQL += ", [ChildAccountID] "
                sSQL += ", [ChildAccountCode] "
                sSQL += ", [ChildAccountDesc] "
                sSQL += ", [AccountID] "
                sSQL += ", [LastUserID] "
                sSQL += ", [LastUpdated] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL &= "  " & .CompanyChildID
                sSQL &= ", " & .ChildAccountID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ChildAccountCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ChildAccountDesc)
                sSQL &= ", " & .AccountID
                sSQL &= ", " & .LastUserID
                sSQL &= ", getdate() "
                sSQL += " ) "
            End With
        Catch e As Exception
            ' On failure the returned text becomes a call to LogCriticalError with this method's
            ' name. The caller therefore still gets an executable statement instead of a partial
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose ID matches, including CompanyChildID and
    ''' ChildAccountID. LastUpdated is stamped by the server.
    ''' </summary>
    Public Shared Function GetSQL_Update_ChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typChildAccountMapping
                sSQL = " UPDATE [ChildAccountMapping] "
                sSQL += " SET "
                sSQL &= "  [CompanyChildID] = " & .CompanyChildID
                sSQL &= ", [ChildAccountID] = " & .ChildAccountID
                sSQL &= ", [ChildAccountCode] = " & typConnection.dbcConnector.Str2SQL(.ChildAccountCode)
                sSQL &= ", [ChildAccountDesc] = " & typConnection.dbcConnector.Str2SQL(.ChildAccountDesc)
                sSQL &= ", [AccountID] = " & .AccountID
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch e As Exception
            ' Same fallback as the insert builder: the returned SQL logs the failure instead of
            ' running a partial UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a delete by primary key only, unlike DeleteChildAccountMappingFromChild, which
    ''' deletes by the company-and-account pair.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ChildAccountMapping(ByVal typChildAccountMapping As cls_ChildAccountMapping, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ChildAccountMapping] "
            sSQL += " WHERE "
            sSQL &= " [ID] = " & typChildAccountMapping.ID
        Catch e As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the joins, so it must begin with a space and its own
    ''' WHERE or ORDER BY. For example, " WHERE ChildAccountMapping.CompanyChildID = 5".
    ''' </summary>
    Public Shared Function GetSQL_ChildAccountMapping(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ChildAccountMapping].[ID] "
            sSQL += ", [ChildAccountMapping].[CompanyChildID] "
            sSQL += ", [ChildAccountMapping].[ChildAccountID] "
            sSQL += ", [ChildAccountMapping].[ChildAccountCode] "
            sSQL += ", [ChildAccountMapping].[ChildAccountDesc] "
            sSQL += ", [ChildAccountMapping].[AccountID] "
            sSQL += ", [ChildAccountMapping].[LastUserID] "
            sSQL += ", [ChildAccountMapping].[LastUpdated] "
            ' The second copy of AccountID feeds _OrigAccountID in Populate_ChildAccountMapping.
            sSQL += ", [ChildAccountMapping].[AccountID] AS [OrigAccountID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountNo", "FMS_Account", "FMS_Account_ML", "AccountCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "AccountDesc")
            sSQL &= " FROM [ChildAccountMapping] "
            ' LEFT JOINs keep mappings whose AccountID matches no FMS_Account row, such as
            ' unmapped ones, in the result; their AccountNo and AccountName are then null.
            sSQL &= " LEFT JOIN FMS_Account ON FMS_Account.ID = ChildAccountMapping.AccountID "
            sSQL &= " LEFT JOIN FMS_Account_ML ON (FMS_Account_ML.FMS_AccountID = FMS_Account.ID "
            ' The language filter sits in the ON clause instead of a WHERE, so an account without
            ' a translation in the current language is still returned.
            sSQL &= " AND FMS_Account_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= sCondition
        Catch e As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns only the first row that matches sSearchClause. When nothing matches, it returns a
    ''' blank cls_ChildAccountMapping.
    ''' </summary>
    Public Shared Function GetChildAccountMapping(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ChildAccountMapping
        Dim typReturn As New cls_ChildAccountMapping

        Try

            Dim sSQL As String = ""
            Dim dstData As DataSet
            Dim dtvData As New DataView

            sSQL = GetSQL_ChildAccountMapping(typConnection, sSearchClause)
            dstData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result is not an error, so it still builds a view and gives a blank object.
            ' An Error result leaves the parameterless DataView, whose Table is Nothing, so
            ' Populate_ChildAccountMapping reports the connector error.
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) <> TrueFalseErrorType.Error Then
                dtvData = New DataView(dstData.Tables(0))
            End If
            typReturn = Populate_ChildAccountMapping(dtvData, typConnection)
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
End Class
