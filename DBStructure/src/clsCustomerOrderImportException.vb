' Reads, writes and queries rows of the CustomerOrderImportExceptions table and maps each row to a
' cls_CustomerOrderImportExceptions object. The GetSQL_ functions only build SQL text. Insert,
' Update, the Get functions, the IsExist checks and PopulateAllCustomerOrderImportExceptions pass
' that text to typConnection.dbcConnector, and reads hand the resulting DataSet to
' Populate_CustomerOrderImportExceptions. Failures are reported through
' typConnection.chlHandler.Err_Handler instead of being thrown, so callers get defaults, False or
' a logging statement rather than an exception. SaveCustomerOrderImportExceptions copies the
' parent order's ID onto each child before inserting it, so that ID must already be set.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities

Public Class clsCustomerOrderImportException

  ''' <summary>
  ''' Fills one object from row lRow of the first table. Because lRow defaults to 0, single-record
  ''' callers get the first row only. When DatasetIsEmpty returns FalseValue, the new object comes
  ''' back with its defaults untouched. An lRow past the last row raises an exception, which is
  ''' reported, and then the same partly filled object is returned.
  ''' </summary>
  Public Shared Function Populate_CustomerOrderImportExceptions(dtsDataset As DataSet, _
                                                                typConnection As IConnectionVars, _
                                                                Optional lRow As Long = 0) As cls_CustomerOrderImportExceptions
    Dim typCustomerOrder_CustomerOrderImportExceptions As New cls_CustomerOrderImportExceptions

    Try

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.TrueValue
          Dim dtrDataRow As DataRow
          dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
          With dtrDataRow

            typCustomerOrder_CustomerOrderImportExceptions.ID = .Item("ID")
            typCustomerOrder_CustomerOrderImportExceptions.CustomerOrderID = .Item("CustomerOrderID")
            ' ToString turns a DBNull in these text columns into an empty string, so they need no
            ' null check of their own.
            typCustomerOrder_CustomerOrderImportExceptions.RawDataLine = .Item("RawDataLine").ToString
            typCustomerOrder_CustomerOrderImportExceptions.ErrorMessage = .Item("ErrorMessage").ToString
            typCustomerOrder_CustomerOrderImportExceptions.FileName = .Item("FileName").ToString
            typCustomerOrder_CustomerOrderImportExceptions.CustomerOrderImportExceptionTypeID = .Item("CustomerOrderImportExceptionTypeID")
            ' A null LogWhen leaves the property at the default the object was created with.
            If Not IsDBNull(.Item("LogWhen")) Then
              typCustomerOrder_CustomerOrderImportExceptions.LogWhen = .Item("LogWhen")
            End If
            ' The stored value is cast to YesNoType, the same enum that the clear-all statement
            ' and the IsExist queries compare against.
            typCustomerOrder_CustomerOrderImportExceptions.IsExceptionCleared = CType(.Item("IsExceptionCleared"), YesNoType)

          End With
        Case TrueFalseErrorType.ErrorValue
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (typCustomerOrder_CustomerOrderImportExceptions)
  End Function

  ''' <summary>
  ''' Builds the UPDATE through GetSQL_Update_CustomerOrderImportExceptions and runs it. The result
  ''' is ExecSQL's Boolean, and a False from ExecSQL is reported with the connector's stored error.
  ''' If an exception occurs, the result stays False.
  ''' </summary>
  Public Shared Function UpdateCustomerOrderImportExceptions(typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, typConnection As IConnectionVars) As Boolean
    Dim bolReturn As Boolean = False
    Try
      Dim strSQLStatement As String = ""

      strSQLStatement = GetSQL_Update_CustomerOrderImportExceptions(typCustomerOrderImportExceptions, typConnection)
      bolReturn = typConnection.dbcConnector.ExecSQL(strSQLStatement)
      If Not bolReturn Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try
    Return (bolReturn)
  End Function

  ''' <summary>
  ''' Follows the same flow as the update but uses the INSERT text. The object's ID is never sent.
  ''' </summary>
  Public Shared Function InsertCustomerOrderImportExceptions(typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, typConnection As IConnectionVars) As Boolean
    Dim bolReturn As Boolean = False
    Try
      Dim strSQLStatement As String = ""

      strSQLStatement = GetSQL_Insert_CustomerOrderImportExceptions(typCustomerOrderImportExceptions, typConnection)
      bolReturn = typConnection.dbcConnector.ExecSQL(strSQLStatement)
      If Not bolReturn Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (bolReturn)
  End Function

#Region "SQL Statements"

  ''' <summary>
  ''' ID is left out of the column list. Text columns go through Str2SQL and LogWhen through
  ''' Date2SQL. The order ID, type ID and cleared flag are concatenated directly.
  ''' </summary>
  Public Shared Function GetSQL_Insert_CustomerOrderImportExceptions(typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try

      With typCustomerOrderImportExceptions
        strSQL = " INSERT INTO [CustomerOrderImportExceptions] "
        strSQL &= " ( "
        strSQL &= "  [CustomerOrderID] "
        strSQL &= ", [RawDataLine] "
        strSQL &= ", [ErrorMessage] "
        strSQL &= ", [FileName] "
        strSQL &= ", [LogWhen] "
        strSQL &= ", [CustomerOrderImportExceptionTypeID] "
        strSQL &= ", [IsExceptionCleared] "
        strSQL &= " ) "
        strSQL &= " VALUES "
        strSQL &= " ( "
        strSQL &= "  " & .CustomerOrderID
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FileName)
        strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
        strSQL &= ", " & .CustomerOrderImportExceptionTypeID
        strSQL &= ", " & .IsExceptionCleared
        strSQL &= " ) "

      End With
    Catch e As Exception
      ' On failure the result becomes a call named after this method, for example EXEC
      ' LogCriticalError 'GetSQL_Insert_CustomerOrderImportExceptions'. A caller that runs the
      ' returned text therefore executes that call instead of a half-built statement.
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (strSQL)
  End Function

  ''' <summary>
  ''' Overwrites every column of the row whose ID matches the object's ID. Fields the object never
  ''' loaded are written back as their defaults.
  ''' </summary>
  Public Shared Function GetSQL_Update_CustomerOrderImportExceptions(typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try

      With typCustomerOrderImportExceptions
        strSQL = " UPDATE [CustomerOrderImportExceptions] "
        strSQL &= " SET "
        strSQL &= "  [CustomerOrderID] = " & .CustomerOrderID
        strSQL &= ", [RawDataLine] = " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
        strSQL &= ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
        strSQL &= ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
        strSQL &= ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
        strSQL &= ", [CustomerOrderImportExceptionTypeID] = " & .CustomerOrderImportExceptionTypeID
        strSQL &= ", [IsExceptionCleared] = " & .IsExceptionCleared
        strSQL &= " WHERE "
        strSQL &= " [ID] "
        strSQL &= " = "
        strSQL &= .ID


      End With
    Catch e As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (strSQL)
  End Function

  ''' <summary>
  ''' Only the object's ID is used, and its other fields are ignored.
  ''' </summary>
  Public Shared Function GetSQL_Delete_CustomerOrderImportExceptions(typCustomerOrderImportExceptions As cls_CustomerOrderImportExceptions, typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try
      strSQL = " DELETE [CustomerOrderImportExceptions] "
      strSQL &= " WHERE "
      strSQL &= " [ID] = " & typCustomerOrderImportExceptions.ID
    Catch e As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (strSQL)
  End Function

  ''' <summary>
  ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and its
  ''' own keyword, for example " WHERE [ID] = 5". The default empty string selects every row.
  ''' </summary>
  Public Shared Function GetSQL_CustomerOrderImportExceptions(typConnection As IConnectionVars, Optional sCondition As String = "") As String
    Dim strSQL As String = ""

    Try
      strSQL = " SELECT "
      strSQL &= "  [ID] "
      strSQL &= ", [CustomerOrderID] "
      strSQL &= ", [RawDataLine] "
      strSQL &= ", [ErrorMessage] "
      strSQL &= ", [FileName] "
      strSQL &= ", [LogWhen] "
      strSQL &= ", [CustomerOrderImportExceptionTypeID] "
      strSQL &= ", [IsExceptionCleared] "

      strSQL &= " FROM [CustomerOrderImportExceptions] "

      strSQL &= sCondition


    Catch e As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (strSQL)

  End Function

  ''' <summary>
  ''' Marks every exception of one order as cleared in a single statement. The method only returns
  ''' the text, so the caller has to execute it. After that, IsExistExceptions finds nothing for the
  ''' order, because it matches only rows whose flag is FalseValue.
  ''' </summary>
  Public Shared Function GetSQL_Update_CustomerOrderImportExceptions_ClearAllByCustomerOrderID(lCustomerOrderID As Long, typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try
      strSQL = " UPDATE [CustomerOrderImportExceptions] "
      strSQL &= " SET "
      strSQL &= " [IsExceptionCleared] = " & YesNoType.TrueValue
      strSQL &= " WHERE "
      strSQL &= " [CustomerOrderID] "
      strSQL &= " = "
      strSQL &= lCustomerOrderID

    Catch e As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (strSQL)

  End Function


#End Region

#Region "GET functions"

  ''' <summary>
  ''' For ID 42 the clause becomes " WHERE [ID] = 42", and the string overload does the rest. When
  ''' no row is read, a new default object is returned rather than Nothing.
  ''' </summary>
  Public Shared Function GetCustomerOrderImportExceptions(lCustomerOrderImportExceptionsID As Long, typConnection As IConnectionVars) As cls_CustomerOrderImportExceptions
    Dim typReturn As New cls_CustomerOrderImportExceptions

    Try

      typReturn = GetCustomerOrderImportExceptions(" WHERE [ID] = " & lCustomerOrderImportExceptionsID, typConnection)

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (typReturn)

  End Function

  ''' <summary>
  ''' Runs the select with the given clause and maps only row 0. A clause that matches several rows
  ''' returns just the first row the database yields.
  ''' </summary>
  Public Shared Function GetCustomerOrderImportExceptions(sSearchClause As String, typConnection As IConnectionVars) As cls_CustomerOrderImportExceptions
    Dim typCustomerOrderImportExceptions As New cls_CustomerOrderImportExceptions

    Try
      Dim strSQL As String = ""

      strSQL = GetSQL_CustomerOrderImportExceptions(typConnection, sSearchClause)

      typCustomerOrderImportExceptions = Populate_CustomerOrderImportExceptions(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try

    Return (typCustomerOrderImportExceptions)

  End Function

#End Region

#Region "Save funtions"

  ''' <summary>
  ''' Stamps each exception held by the order with the order's ID and inserts it as a new row,
  ''' whatever ID it already has, so calling this twice for the same order inserts the rows twice.
  ''' Insert results are not checked, so one failed insert is reported and the loop moves on.
  ''' </summary>
  Public Shared Sub SaveCustomerOrderImportExceptions(typCustomerOrder As cls_CustomerOrder, typConnection As IConnectionVars)
    Try
      For Each typCustomerOrderImportException As cls_CustomerOrderImportExceptions In typCustomerOrder.CustomerOrderImportExceptions
        typCustomerOrderImportException.CustomerOrderID = typCustomerOrder.ID
        InsertCustomerOrderImportExceptions(typCustomerOrderImportException, typConnection)
      Next
    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try
  End Sub

#End Region

#Region "Is Exist funtions"
  ''' <summary>
  ''' Looks for any uncleared exception on the order and fetches at most one ID. Only FalseValue
  ''' from DatasetIsEmpty yields False. An error result or an exception falls through to the last
  ''' line, so a check that could not run counts as exceptions present.
  ''' </summary>
  Public Shared Function IsExistExceptions(lCustomerOrderID As Long,
                                           typConnection As IConnectionVars) As Boolean
    Try
      Dim strSQL As String = ""
      strSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
      strSQL &= " WHERE CustomerOrderID = " & lCustomerOrderID
      strSQL &= " AND IsExceptionCleared = " & YesNoType.FalseValue
      Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
        Case TrueFalseErrorType.ErrorValue
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case TrueFalseErrorType.TrueValue
          Return True
        Case TrueFalseErrorType.FalseValue
          Return False
      End Select

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try
    Return True
  End Function

  Public Shared Function IsExistAddressExceptions(lCustomerOrderID As Long,
                                           typConnection As IConnectionVars) As Boolean
    Try
      Dim strSQL As String = ""
      ' The address exception type ID is looked up by parameter name on every call. Val reads the
      ' leading number of the returned text, so "12" gives 12, while non-numeric text gives 0 and
      ' the query then filters on type 0.
      Dim GetValue = CLng(Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", ReturnTypes.ID, "RECEIVER_ADDRESS_EXCEPTION", ReturnTypes.ID, False, False)))
      strSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
      strSQL &= " WHERE CustomerOrderID = " & lCustomerOrderID
      strSQL &= " AND CustomerOrderImportExceptionTypeID = " & GetValue
      strSQL &= " AND IsExceptionCleared = " & YesNoType.FalseValue
      Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
        Case TrueFalseErrorType.ErrorValue
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case TrueFalseErrorType.TrueValue
          Return True
        Case TrueFalseErrorType.FalseValue
          Return False
      End Select

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try
    Return True
  End Function
#End Region

#Region "Object funtions"

  ''' <summary>
  ''' Appends one object per returned row to the order's existing collection without clearing it, so
  ''' calling this twice duplicates the in-memory list. Every result other than ErrorValue reaches
  ''' the loop, which passes each row index to Populate_CustomerOrderImportExceptions.
  ''' </summary>
  Public Shared Sub PopulateAllCustomerOrderImportExceptions(typConnection As IConnectionVars,
                                                             typCustomerOrder As cls_CustomerOrder)
    Try
      Dim strSQL As String = ""
      strSQL = GetSQL_CustomerOrderImportExceptions(typConnection, " WHERE CustomerOrderID = " & typCustomerOrder.ID)
      Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
        Case TrueFalseErrorType.ErrorValue
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case Else
          For lRowCount As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
            typCustomerOrder.CustomerOrderImportExceptions.Add(Populate_CustomerOrderImportExceptions(dtsData, typConnection, lRowCount))
          Next
      End Select

    Catch e As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
    End Try
  End Sub
#End Region

End Class
