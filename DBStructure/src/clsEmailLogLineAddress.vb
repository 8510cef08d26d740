' Loads, saves and builds SQL for rows of the EmailLogLineAddress table, each holding one email
' address and a status for one email log line. Reads go through GetSQL_EmailLogLineAddress, then
' the connector's GetDataSet, then Populate_EmailLogLineAddress, which maps each DataRow into a
' cls_EmailLogLineAddress. Writes build their statement with the GetSQL_Insert/Update/Delete
' helpers and run it through the shared dbcConnector, which also holds the transaction state and
' the last error. All failures go to chlHandler.Err_Handler instead of being thrown, so callers
' see a default object or a False result.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA.Enums

Public Class clsEmailLogLineAddress

   ''' <summary>
   ''' Copies the four columns into a new object; if any conversion throws, for example CLng on a
   ''' DBNull StatusID, the error is reported and the object is returned with only the fields set
   ''' before the failure.
   ''' </summary>
   Public Shared Function Populate_EmailLogLineAddress(rowEmailLogLineAddress As DataRow, typConnection As IConnectionVars) As cls_EmailLogLineAddress

      Populate_EmailLogLineAddress = New cls_EmailLogLineAddress
      Try
         With rowEmailLogLineAddress
            Populate_EmailLogLineAddress.ID = CLng(.Item("ID"))
            Populate_EmailLogLineAddress.EmailLogLineID = CLng(.Item("EmailLogLineID"))

            Populate_EmailLogLineAddress.EmailAddress = .Item("EmailAddress").ToString()
            Populate_EmailLogLineAddress.StatusID = CLng(.Item("StatusID"))

         End With
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try


   End Function

   ''' <summary>
   ''' Runs the update in its own transaction: begin, execute, then commit only if execution
   ''' succeeded, so the result is True only when both steps succeed.
   ''' </summary>
   Public Shared Function UpdateEmailLogLineAddress(typEmailLogLineAddress As cls_EmailLogLineAddress, typConnection As IConnectionVars) As Boolean

      UpdateEmailLogLineAddress = False
      Try
         Dim sSQL As String = ""

         typConnection.dbcConnector.BeginTransaction()

         sSQL = GetSQL_Update_EmailLogLineAddress(typEmailLogLineAddress, typConnection)

         UpdateEmailLogLineAddress = typConnection.dbcConnector.ExecTransaction(sSQL)
         If UpdateEmailLogLineAddress Then UpdateEmailLogLineAddress = typConnection.dbcConnector.CommitTransaction()

         ' A False from either ExecTransaction or CommitTransaction ends here, and the error
         ' reported is the one the connector stored, not a thrown exception.
         If UpdateEmailLogLineAddress = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' Same begin, execute and commit sequence as UpdateEmailLogLineAddress, but with the INSERT
   ''' statement.
   ''' </summary>
   Public Shared Function InsertEmailLogLineAddress(typEmailLogLineAddress As cls_EmailLogLineAddress, typConnection As IConnectionVars) As Boolean

      InsertEmailLogLineAddress = False
      Try
         Dim sSQL As String = ""

         typConnection.dbcConnector.BeginTransaction()

         sSQL = GetSQL_Insert_EmailLogLineAddress(typEmailLogLineAddress, typConnection)

         InsertEmailLogLineAddress = typConnection.dbcConnector.ExecTransaction(sSQL)
         If InsertEmailLogLineAddress Then InsertEmailLogLineAddress = typConnection.dbcConnector.CommitTransaction()

         If InsertEmailLogLineAddress = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ' Clears the connector's stored error after it has been reported.
            typConnection.dbcConnector.ClearErrorException()
         End If
      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()

         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' Replaces every address row of a log line: all existing rows for the line's ID are deleted,
   ''' then each object in Addresses is inserted again. No transaction is begun or committed here,
   ''' so those steps are left to the caller. A failed statement returns False at once, and later
   ''' addresses are not written. An exception rolls back. For a line with ID 15 and two addresses,
   ''' the method runs one DELETE with EmailLogLineID = 15 and then two INSERTs that both carry 15.
   ''' </summary>
   Public Shared Function SaveEmailLogLineAddress(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean

      SaveEmailLogLineAddress = False
      Try

         Dim sSQL As String = ""
         sSQL = "DELETE FROM EmailLogLineAddress " &
                       "WHERE EmailLogLineID = " & typEmailLogLine.ID
         SaveEmailLogLineAddress = typConnection.dbcConnector.ExecTransaction(sSQL)
         If Not SaveEmailLogLineAddress Then Exit Function

         For Each typEmailLogLineAddress As cls_EmailLogLineAddress In typEmailLogLine.Addresses

            ' Writes the parent ID back into the in-memory object so the INSERT links it to this
            ' line, even if it held a different or zero ID.
            typEmailLogLineAddress.EmailLogLineID = typEmailLogLine.ID
            ' A StatusID of 0 counts as unset and is replaced, in the object itself, by the ID
            ' that clsParamVar.GetID returns for EMAILLOGDETAIL_STATUS with 4.
            If typEmailLogLineAddress.StatusID = 0 Then
               typEmailLogLineAddress.StatusID = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ReturnTypes.Code, False)
            End If
            sSQL = GetSQL_Insert_EmailLogLineAddress(typEmailLogLineAddress, typConnection)
            SaveEmailLogLineAddress = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not SaveEmailLogLineAddress Then
               Exit Function
            End If
         Next

         Return True

      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return SaveEmailLogLineAddress
   End Function

   ''' <summary>
   ''' Builds the statement as plain text. Numeric fields are concatenated directly and the address
   ''' goes through Str2SQL. With EmailLogLineID 15 and StatusID 3, the VALUES part reads "( 15,
   ''' &lt;Str2SQL of the address&gt;, 3 )". The row ID is omitted, so the database supplies it.
   ''' </summary>
   Public Shared Function GetSQL_Insert_EmailLogLineAddress(typEmailLogLineAddress As cls_EmailLogLineAddress, typConnection As IConnectionVars) As String

      GetSQL_Insert_EmailLogLineAddress = ""

      Try

         With typEmailLogLineAddress


            GetSQL_Insert_EmailLogLineAddress = " INSERT INTO [EmailLogLineAddress] "
            GetSQL_Insert_EmailLogLineAddress &= " ( "
            GetSQL_Insert_EmailLogLineAddress &= "  [EmailLogLineID] "
            GetSQL_Insert_EmailLogLineAddress &= ", [EmailAddress] "
            GetSQL_Insert_EmailLogLineAddress &= ", [StatusID] "
            GetSQL_Insert_EmailLogLineAddress &= " ) "
            GetSQL_Insert_EmailLogLineAddress &= " VALUES "
            GetSQL_Insert_EmailLogLineAddress &= " ( "
            GetSQL_Insert_EmailLogLineAddress &= "  " & .EmailLogLineID
            GetSQL_Insert_EmailLogLineAddress &= ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
            GetSQL_Insert_EmailLogLineAddress &= ", " & .StatusID
            GetSQL_Insert_EmailLogLineAddress &= " ) "

         End With

      Catch ex As Exception
         ' On failure the caller gets a statement that runs the LogCriticalError procedure with
         ' this method's name, instead of an empty string, so executing it still records the
         ' problem.
         GetSQL_Insert_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' Overwrites all three data columns of the single row whose ID matches the object's ID.
   ''' </summary>
   Public Shared Function GetSQL_Update_EmailLogLineAddress(typEmailLogLineAddress As cls_EmailLogLineAddress, typConnection As IConnectionVars) As String

      GetSQL_Update_EmailLogLineAddress = ""

      Try

         With typEmailLogLineAddress


            GetSQL_Update_EmailLogLineAddress = " UPDATE [EmailLogLineAddress] "
            GetSQL_Update_EmailLogLineAddress &= " SET "
            GetSQL_Update_EmailLogLineAddress &= "  [EmailLogLineID] = " & .EmailLogLineID
            GetSQL_Update_EmailLogLineAddress &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
            GetSQL_Update_EmailLogLineAddress &= ", [StatusID] = " & .StatusID
            GetSQL_Update_EmailLogLineAddress &= " WHERE "
            GetSQL_Update_EmailLogLineAddress &= " [ID] "
            GetSQL_Update_EmailLogLineAddress &= " = "
            GetSQL_Update_EmailLogLineAddress &= .ID

         End With

      Catch ex As Exception
         GetSQL_Update_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' Removes one row by its own ID, unlike SaveEmailLogLineAddress, which deletes by parent line.
   ''' </summary>
   Public Shared Function GetSQL_Delete_EmailLogLineAddress(typEmailLogLineAddress As cls_EmailLogLineAddress, typConnection As IConnectionVars) As String

      GetSQL_Delete_EmailLogLineAddress = ""
      Try

         GetSQL_Delete_EmailLogLineAddress = " DELETE [EmailLogLineAddress] "
         GetSQL_Delete_EmailLogLineAddress &= " WHERE "
         GetSQL_Delete_EmailLogLineAddress &= " [ID] = " & typEmailLogLineAddress.ID

      Catch ex As Exception
         GetSQL_Delete_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and
   ''' WHERE (or another clause). With the default empty string, the query selects every row of the
   ''' table.
   ''' </summary>
   Public Shared Function GetSQL_EmailLogLineAddress(typConnection As IConnectionVars, Optional sCondition As String = "") As String

      GetSQL_EmailLogLineAddress = ""
      Try

         GetSQL_EmailLogLineAddress = " SELECT "
         GetSQL_EmailLogLineAddress &= "  [ID] "
         GetSQL_EmailLogLineAddress &= ", [EmailLogLineID] "
         GetSQL_EmailLogLineAddress &= ", [EmailAddress] "
         GetSQL_EmailLogLineAddress &= ", [StatusID] "
         GetSQL_EmailLogLineAddress &= " FROM [EmailLogLineAddress] "
         GetSQL_EmailLogLineAddress &= sCondition
      Catch ex As Exception
         GetSQL_EmailLogLineAddress = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' Only wraps the ID in a WHERE clause and delegates to the String overload, which Visual Basic
   ''' picks by the argument's type.
   ''' </summary>
   Public Shared Function GetEmailLogLineAddress(lEmailLogLineAddressID As Long, typConnection As IConnectionVars) As cls_EmailLogLineAddress

      GetEmailLogLineAddress = New cls_EmailLogLineAddress
      Try

         GetEmailLogLineAddress = GetEmailLogLineAddress(" WHERE [ID] = " & lEmailLogLineAddressID, typConnection)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function

   ''' <summary>
   ''' Returns a blank new object when nothing matches or on error, and the first row when several
   ''' match, so callers cannot tell "not found" from a default object except by its field values.
   ''' </summary>
   Public Shared Function GetEmailLogLineAddress(sSearchClause As String, typConnection As IConnectionVars) As cls_EmailLogLineAddress

      GetEmailLogLineAddress = New cls_EmailLogLineAddress
      Try

         Dim sSQL As String = ""
         sSQL = GetSQL_EmailLogLineAddress(typConnection, sSearchClause)
         Dim dstGeneric As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

         ' Of the TrueFalseErrorType results, only TrueErr leads to reading rows, so TrueErr here
         ' marks a non-empty result.
         Select Case typConnection.dbcConnector.DatasetIsEmpty(dstGeneric)
            Case TrueFalseErrorType.Empty
            'Not found
            Case TrueFalseErrorType.FalseErr
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Case TrueFalseErrorType.TrueErr
               'Return populated object
               GetEmailLogLineAddress = Populate_EmailLogLineAddress(dstGeneric.Tables(0).Rows(0), typConnection)
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function
   Public Shared Sub PopulateEmailLogLineAddresses(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars, Optional bOnlyOutstanding As Boolean = False, Optional lAddressID As Long = 0)

      Try

         Dim sSQL As String = ""

         Dim sCriteria = " WHERE EmailLogLineID = " & typEmailLogLine.ID

         ' The two status IDs come from the EMAILLOGDETAIL_STATUS parameters with 7 and 4. The 4
         ' is the same one SaveEmailLogLineAddress assigns to unset statuses.
         If bOnlyOutstanding Then
            sCriteria &= " AND StatusID IN (" & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 7, LANTAVIA.Enums.ReturnTypes.Code, False)
            sCriteria &= ", " & clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, LANTAVIA.Enums.ReturnTypes.Code, False)
            sCriteria &= ")"
         End If

         ' Zero or negative values add no ID filter.
         If lAddressID > 0 Then
            sCriteria &= " AND ID = " & lAddressID
         End If


         sSQL = GetSQL_EmailLogLineAddress(typConnection, sCriteria)

         Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
         Dim typLine As cls_EmailLogLineAddress

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
            Case TrueFalseErrorType.Empty
               Exit Sub
            ' After reporting the error, the Select ends and nothing is added to Addresses.
            Case TrueFalseErrorType.FalseErr
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Case TrueFalseErrorType.TrueErr

               With dst.Tables(0)
                  For Each dtr As DataRow In .Rows
                     typLine = Populate_EmailLogLineAddress(dtr, typConnection)
                     typEmailLogLine.Addresses.Add(typLine)
                  Next
               End With
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Sub

   ''' <summary>
   ''' Matches on EmailAddress across all log lines, not within one line, and excludes the row whose
   ''' ID equals lExceptID. With the default of 0, the clause only drops rows whose ID is 0. The
   ''' result is True for at least one match, and False when nothing matches, on a query error, or
   ''' on an exception.
   ''' </summary>
   Public Shared Function IsExist_EmailLogLineAddress(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0 _
                                 ) As Boolean

      IsExist_EmailLogLineAddress = False

      Try

         Dim sSQL As String = ""
         sSQL = GetSQL_EmailLogLineAddress(typConnection, " WHERE [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
         Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
            Case TrueFalseErrorType.FalseErr
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
               Return False
            Case TrueFalseErrorType.Empty
               Return False
            Case TrueFalseErrorType.TrueErr
               Return True
            ' Any other result leaves the initial False in place.
            Case Else
               Exit Select
         End Select

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

   End Function


End Class
