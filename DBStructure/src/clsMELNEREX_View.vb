''' <summary>
''' Keeps rows of the [MELNEREX_View] table in step with real database views. Reads build a SELECT
''' with GetSQL_MELNEREX_View, fetch a DataSet through the connector, and copy one row into a
''' cls_MELNEREX_View with Populate_MELNEREX_View. Insert and update open a transaction, write the
''' table row from generated SQL, then run CREATE VIEW or ALTER VIEW for Prefix plus Name over the
''' stored SQL_Statement, committing only when both steps succeed. ViewExists_InDB picks CREATE or
''' ALTER, and QuoteViewName brackets the name. Failures go to the connection's chlHandler rather
''' than being thrown, so callers see default objects, empty strings or False.
''' </summary>
Public Class clsMELNEREX_View

  ''' <summary>
  ''' Copies only row iRow of the first table. When DatasetIsEmpty reports Null, nothing is copied
  ''' and a default-valued object comes back. An iRow past the last row throws, and the Catch below
  ''' logs it.
  ''' </summary>
  Public Shared Function Populate_MELNEREX_View(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_MELNEREX_View
    Dim typMELNEREX_View As New cls_MELNEREX_View
    Dim drwRow As DataRow
    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case LANTAVIA.Enums.TrueFalseErrorType.False
          drwRow = dtsDataset.Tables(0).Rows(iRow)
          With typMELNEREX_View
            ' ID, EnteredByID and LastUserID are assigned without a DBNull check, so a null there
            ' raises an exception that the Catch logs. The text columns use ToString, which turns
            ' DBNull into an empty string.
            .ID = drwRow("ID")
            .Name = drwRow("Name").ToString
            .Description = drwRow("Description").ToString
            .SQL_Statement = drwRow("SQL_Statement").ToString
            .Notes = drwRow("Notes").ToString
            .EnteredByID = drwRow("EnteredByID")
            .LastUserID = drwRow("LastUserID")
            ' The two date columns are copied only when not null; otherwise the object keeps
            ' whatever values it was constructed with.
            If Not IsDBNull(drwRow("LastUpdated")) Then
              .LastUpdated = drwRow("LastUpdated")
            End If
            If Not IsDBNull(drwRow("DateEntered")) Then
              .DateEntered = drwRow("DateEntered")
            End If
          End With
          drwRow = Nothing
        ' No rows: the object is returned untouched.
        Case LANTAVIA.Enums.TrueFalseErrorType.Null

        ' The connector's stored exception is passed to the handler instead of a caught one.
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return typMELNEREX_View
  End Function

  ''' <summary>
  ''' Order matters: begin the transaction, write the table row, create or alter the view, then
  ''' commit. A failure at any step rolls the whole unit back and logs it. Example: with Prefix P
  ''' and Name Sales, the second statement is ALTER VIEW [PSales] AS followed by SQL_Statement.
  ''' </summary>
  Public Shared Function UpdateMELNEREX_View(ByVal typMELNEREX_View As cls_MELNEREX_View, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim strSQL As String = ""
      typConnection.dbcConnector.BeginTransaction()
      strSQL = GetSQL_Update_MELNEREX_View(typMELNEREX_View, typConnection)
      ' An empty string means the builder rejected the record (blank Name, SQL_Statement or Notes)
      ' and already logged why. Rolling back closes the transaction opened just above.
      If strSQL.Trim = "" Then
        typConnection.dbcConnector.RollbackTransaction()
        Return False
      End If
      blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
      ' The existence check runs even when the row write failed. Its result only chooses the
      ' keyword, because the view statement below is gated on blnSuccess.
      If Not ViewExists_InDB(cls_MELNEREX_View.Prefix & typMELNEREX_View.Name, typConnection) Then
        strSQL = "CREATE VIEW "
      Else
        strSQL = "ALTER VIEW "
      End If
      strSQL &= QuoteViewName(cls_MELNEREX_View.Prefix & typMELNEREX_View.Name) & " AS " & typMELNEREX_View.SQL_Statement
      ' The DDL runs only if the row write succeeded, and the commit only if both did.
      If blnSuccess Then blnSuccess = typConnection.dbcConnector.ExecSQL(strSQL)
      If blnSuccess Then
        blnSuccess = typConnection.dbcConnector.CommitTransaction()
      End If

      ' Reached when any of the three steps returned False. The connector's recorded exception is
      ' logged after the rollback.
      If Not blnSuccess Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If
    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return blnSuccess
  End Function

  ''' <summary>
  ''' Follows the same transaction sequence as UpdateMELNEREX_View. After a successful INSERT, the
  ''' connector's Identity value is written into typMELNEREX_View.ID before the view statement runs.
  ''' </summary>
  Public Shared Function InsertMELNEREX_View(ByVal typMELNEREX_View As cls_MELNEREX_View, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim strSQL As String = ""
      typConnection.dbcConnector.BeginTransaction()
      strSQL = GetSQL_Insert_MELNEREX_View(typMELNEREX_View, typConnection)
      If strSQL.Trim = "" Then
        typConnection.dbcConnector.RollbackTransaction()
        Return False
      End If
      blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
      If blnSuccess Then
        typMELNEREX_View.ID = typConnection.dbcConnector.Identity
      End If

      If Not ViewExists_InDB(cls_MELNEREX_View.Prefix & typMELNEREX_View.Name, typConnection) Then
        strSQL = "CREATE VIEW "
      Else
        strSQL = "ALTER VIEW "
      End If

      strSQL &= QuoteViewName(cls_MELNEREX_View.Prefix & typMELNEREX_View.Name) & " AS " & typMELNEREX_View.SQL_Statement
      If blnSuccess Then blnSuccess = typConnection.dbcConnector.ExecSQL(strSQL)
      If blnSuccess Then
        blnSuccess = typConnection.dbcConnector.CommitTransaction()
      End If


      If Not blnSuccess Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        ' Unlike the update path, ClearErrorException is called here after the connector's error
        ' is logged.
        typConnection.dbcConnector.ClearErrorException()
      End If
    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return blnSuccess
  End Function

  ''' <summary>
  ''' Requires a non-blank Name and SQL_Statement; Notes may be empty here, unlike in the update
  ''' builder. The object's date values are ignored: LastUpdated and DateEntered both take the
  ''' server's getdate(). The numbered trailing comments pair each column with its value.
  ''' </summary>
  Public Shared Function GetSQL_Insert_MELNEREX_View(ByVal typMELNEREX_View As cls_MELNEREX_View, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typMELNEREX_View
        If .Name = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Name cannot be blank.", vbCritical)
          Return strSQL
        End If
        If .SQL_Statement = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL_Statement cannot be empty.", vbCritical)
          Return strSQL
        End If
        strSQL = " INSERT INTO [MELNEREX_View] "
        strSQL += " ( "
        strSQL += "  [Name] " '001
        strSQL += ", [Description] " '002
        strSQL += ", [SQL_Statement] " '003
        strSQL += ", [Notes] " '004
        strSQL += ", [EnteredByID] " '005
        strSQL += ", [LastUserID] " '006
        strSQL += ", [LastUpdated] " '007
        strSQL += ", [DateEntered] " '008
        strSQL += " ) "
        strSQL += " VALUES "
        strSQL += " ( "
        strSQL += "  " & typConnection.dbcConnector.Str2SQL(.Name) '001
        strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description) '002
        strSQL += ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement) '003
        strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes) '004
        ' The user IDs are appended as bare numbers with no quoting.
        strSQL += ", " & .EnteredByID '005
        strSQL += ", " & .LastUserID '006
        strSQL += ", getdate() " '007
        strSQL += ", getdate() " '008
        strSQL += " ) "
      End With
    Catch ex As Exception
      ' On an exception the result is a call to LogCriticalError naming this method, not an empty
      ' string.
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return strSQL
  End Function

  ''' <summary>
  ''' Requires Name, SQL_Statement and Notes to be non-blank. Only LastUpdated is stamped with
  ''' getdate(), so DateEntered keeps its stored value. The row is matched by ID alone; for ID 7 the
  ''' text ends with WHERE [ID] = 7.
  ''' </summary>
  Public Shared Function GetSQL_Update_MELNEREX_View(ByVal typMELNEREX_View As cls_MELNEREX_View, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typMELNEREX_View
        If .Name = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", vbCritical)
          Return strSQL
        End If
        If .SQL_Statement = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SQL_Statement] cannot be empty.", vbCritical)
          Return strSQL
        End If
        If .Notes = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Notes] cannot be empty.", vbCritical)
          Return strSQL
        End If
        strSQL = " UPDATE [MELNEREX_View] "
        strSQL += " SET "
        strSQL += "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) '001
        strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) '002
        strSQL += ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement) '003
        strSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) '004
        strSQL += ", [EnteredByID] = " & .EnteredByID '005
        strSQL += ", [LastUserID] = " & .LastUserID '006
        strSQL += ", [LastUpdated] = getdate() " '007
        strSQL += " WHERE "
        strSQL += " [ID] "
        strSQL += " = "
        strSQL &= .ID
      End With
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return strSQL
  End Function

  ''' <summary>
  ''' Only ID is used, with no checks, so an ID of 0 yields DELETE [MELNEREX_View] WHERE [ID] = 0.
  ''' This builds text only; nothing here executes it.
  ''' </summary>
  Public Shared Function GetSQL_Delete_MELNEREX_View(ByVal typMELNEREX_View As cls_MELNEREX_View, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      strSQL = " DELETE [MELNEREX_View] "
      strSQL += " WHERE "
      strSQL += " [ID] = " & typMELNEREX_View.ID
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return strSQL
  End Function

  ''' <summary>
  ''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading space
  ''' and keyword, e.g. " WHERE [ID] = 5". The default empty string selects every row. The column
  ''' names match those Populate_MELNEREX_View reads.
  ''' </summary>
  Public Shared Function GetSQL_MELNEREX_View(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim strSQL As String = ""
    Try
      strSQL = " SELECT "
      strSQL += "  [ID] "
      strSQL += ", [Name] "
      strSQL += ", [Description] "
      strSQL += ", [SQL_Statement] "
      strSQL += ", [Notes] "
      strSQL += ", [EnteredByID] "
      strSQL += ", [LastUserID] "
      strSQL += ", [LastUpdated] "
      strSQL += ", [DateEntered] "
      strSQL += " FROM [MELNEREX_View] "
      strSQL += sCondition
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return strSQL
  End Function

  ''' <summary>
  ''' Turns the numeric ID into a WHERE clause and delegates to the search overload, so both paths
  ''' share one query builder.
  ''' </summary>
  Public Shared Function GetMELNEREX_View(ByVal lMELNEREX_ViewID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MELNEREX_View
    Dim typMELNEREX_View As New cls_MELNEREX_View
    Try
      typMELNEREX_View = GetMELNEREX_View(" WHERE [ID] = " & lMELNEREX_ViewID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return typMELNEREX_View
  End Function

  ''' <summary>
  ''' Only the first returned row (index 0) is populated; any further matches are ignored.
  ''' </summary>
  Public Shared Function GetMELNEREX_View(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MELNEREX_View
    Dim typMELNEREX_View As New cls_MELNEREX_View
    Try
      Dim strSQL As String = ""
      Dim dtsDataset As DataSet
      strSQL = GetSQL_MELNEREX_View(typConnection, sSearchClause)
      dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
      typMELNEREX_View = Populate_MELNEREX_View(dtsDataset, typConnection, 0)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return typMELNEREX_View
  End Function

  ''' <summary>
  ''' Reports whether another row already uses the name sCode. lExceptID lets an edited record skip
  ''' itself. Example: sCode Sales with lExceptID 12 is True only if a row named Sales has an ID
  ''' other than 12. The default 0 excludes only a row whose ID is 0.
  ''' </summary>
  Public Shared Function IsExist_MELNEREX_View(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
    Dim blnResult As Boolean = False
    Try
      Dim strSQL As String = ""
      strSQL = GetSQL_MELNEREX_View(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
      ' Rows present (False from DatasetIsEmpty) means the name is taken. No rows or a connector
      ' error both give False, and only the error is logged.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
          Return False
        Case LANTAVIA.Enums.TrueFalseErrorType.False
          Return True
        Case LANTAVIA.Enums.TrueFalseErrorType.Null
          Return False
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    ' Reached only after a caught exception, or if DatasetIsEmpty returned a value none of the
    ' cases match.
    Return blnResult
  End Function

  ''' <summary>
  ''' Searches sys.objects for a view (type 'V') whose name matches, with single quotes doubled
  ''' inside the literal. A connector error counts as "not found" without being logged; only thrown
  ''' exceptions are logged.
  ''' </summary>
  Public Shared Function ViewExists_InDB(ByVal sViewName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try
      Dim strSQL As String = ""
      Dim dtsDataset As DataSet
      strSQL = "SELECT  name"
      strSQL += " FROM sys.objects "
      strSQL += " WHERE type = 'V' and name like '" & Replace(sViewName, "'", "''") & "'"
      dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case LANTAVIA.Enums.TrueFalseErrorType.Error, LANTAVIA.Enums.TrueFalseErrorType.Null
          Return False
        Case LANTAVIA.Enums.TrueFalseErrorType.False
          Return True
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
      Return False
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Wraps the name in brackets and doubles any closing bracket inside it, so the name stays one
  ''' identifier. Example: a]b becomes [a]]b].
  ''' </summary>
  Private Shared Function QuoteViewName(ByVal sViewName As String) As String
    Return "[" & sViewName.Replace("]", "]]") & "]"
  End Function


End Class
