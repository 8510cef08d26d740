' Loads, saves and unlinks POSDataBinding rows, each of which ties a reference (ReferenceID plus
' ReferenceTypeID) and one of its properties to a binding data source and member. Reads go through
' GetSQL_POSDataBinding, then the connector's GetDataSet, then Populate_POSDataBindingList, which
' turns each row into a cls_POSDataBinding marked Parsed. Writes build a SQL string with one of
' the GetSQL_ builders and run it through ExecTransaction, and SavePOSDataBindings routes each
' item to insert, update or delete by its State. Errors are passed to the connection's Err_Handler
' instead of being thrown, so callers see only a False, an empty list or a blank object.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports System

''' <summary>
''' Every member is Shared and holds no state; the connection passed in supplies both the database
''' connector and the error handler.
''' </summary>
Public Class clsPOSDataBinding

#Region "Functions"

#Region "Populate"

  ''' <summary>
  ''' Populates the POSDataBinding list
  ''' </summary>
  ''' <param name="dtsDataset">Dataset containing the underlying data</param>
  ''' <param name="typConnection">Connection</param>
  ''' <param name="iRow">Index of optional row that must be populated</param>
  ''' <returns>POSDataBinding list</returns>
  Public Shared Function Populate_POSDataBindingList(ByVal dtsDataset As DataSet,
                                                 ByVal typConnection As IConnectionVars,
                                                 Optional ByVal iRow As Integer = 0) As List(Of cls_POSDataBinding)

    Dim lstPOSDataBindings As New List(Of cls_POSDataBinding)
    Dim tfeResult As TrueFalseErrorType

    Try

      ' DatasetIsEmpty answers in three states: Error is reported, True (no rows) leaves the list
      ' empty, and only False leads to reading rows.
      tfeResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If tfeResult <> TrueFalseErrorType.Error Then
        If tfeResult = TrueFalseErrorType.False Then

          ' Fill in an object for each row of the dataset
          For Each dtrRowPOSDataBinding As DataRow In dtsDataset.Tables(0).Rows
            ' A fresh object per row, so each returned item is independent of the DataRow it came
            ' from.
            Dim typPOSDataBinding As New cls_POSDataBinding

            'Populate the base
            typPOSDataBinding.ID = CLng(dtrRowPOSDataBinding.Item("ID"))

            'Populate the unique properties
            typPOSDataBinding.ReferenceID = CLng(dtrRowPOSDataBinding.Item("ReferenceID"))
            ' CLng throws on a DBNull ID or reference column; the Catch below reports it, and the
            ' list returned then holds only the rows converted before the bad one.
            typPOSDataBinding.ReferenceTypeID = CLng(dtrRowPOSDataBinding.Item("ReferenceTypeID"))
            ' A null text column becomes an empty string through ToString rather than failing.
            typPOSDataBinding.ReferencePropertyName = dtrRowPOSDataBinding.Item("ReferencePropertyName").ToString
            typPOSDataBinding.BindingDataSource = dtrRowPOSDataBinding.Item("BindingDataSource").ToString
            typPOSDataBinding.BindingMember = dtrRowPOSDataBinding.Item("BindingMember").ToString
            ' A null LastUpdated leaves the property at whatever default cls_POSDataBinding gives
            ' it.
            If Not IsDBNull(dtrRowPOSDataBinding.Item("LastUpdated")) Then typPOSDataBinding.LastUpdated = CDate(dtrRowPOSDataBinding.Item("LastUpdated"))

            'Set the state to parsed
            typPOSDataBinding.State = ePOSObjectState.Parsed

            'Add POSDataBinding to the return list
            lstPOSDataBindings.Add(typPOSDataBinding)


            'Clear
            dtrRowPOSDataBinding = Nothing

          Next dtrRowPOSDataBinding

        End If
      Else
        ' Reached only when the empty check itself failed; the connector's stored exception is
        ' reported and an empty list is returned.
        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstPOSDataBindings

  End Function

#End Region

#Region "Update"

  ''' <summary>
  ''' Update the POSDataBinding
  ''' </summary>
  ''' <param name="typPOSDataBinding">typed POSDataBinding object</param>
  ''' <param name="typConnection">Connection</param>
  ''' <returns>True if update succeeds</returns>
  Public Shared Function UpdatePOSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding,
                                        ByVal typConnection As IConnectionVars) As Boolean

    Dim bUpdatePOSDataBinding As Boolean = False
    Dim sSql As String = ""

    Try

      ' If the builder hit an exception it returns an EXEC LogCriticalError statement, and that
      ' statement is what gets executed here.
      sSql = GetSQL_Update_POSDataBinding(typPOSDataBinding, typConnection)

      ' The result of ExecTransaction is the method's result; False means the connector recorded
      ' an error, which is reported next.
      bUpdatePOSDataBinding = typConnection.dbcConnector.ExecTransaction(sSql)
      If Not bUpdatePOSDataBinding Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bUpdatePOSDataBinding

  End Function

#End Region

#Region "Delete"

  ''' <summary>
  ''' Delete the POSDataBinding
  ''' </summary>
  ''' <param name="typPOSDataBinding">typed POSDataBinding object</param>
  ''' <param name="typConnection">Connection</param>
  ''' <returns>True if delete succeeds</returns>
  Public Shared Function DeletePOSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding,
                                              ByVal typConnection As IConnectionVars) As Boolean

    Dim bDeletePOSDataBinding As Boolean = False
    Dim sSql As String = ""

    Try

      ' Deleting does not remove the row: both reference columns are set to 0 and the row is saved
      ' through the update SQL, so it stays in the table unlinked. The caller's object is changed
      ' too and keeps the zeroed IDs afterwards.
      typPOSDataBinding.ReferenceTypeID = 0
      typPOSDataBinding.ReferenceID = 0
      sSql = GetSQL_Update_POSDataBinding(typPOSDataBinding, typConnection)

      bDeletePOSDataBinding = typConnection.dbcConnector.ExecTransaction(sSql)
      If Not bDeletePOSDataBinding Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bDeletePOSDataBinding

  End Function

  ''' <summary>
  ''' Unlinks every binding of one reference at once by zeroing both reference columns. For
  ''' ReferenceID 12 and ReferenceTypeID 3 the statement ends in WHERE [ReferenceID] = 12 AND
  ''' [ReferenceTypeID] = 3. The Long values are concatenated straight into the SQL.
  ''' </summary>
  Public Shared Function RemovePOSDataBindingLinksForControl(ByVal lPOSReferenceID As Long, ByVal lPOSReferenceTypeID As Long, ByVal typConnection As IConnectionVars) As Boolean

    Dim bDeletePOSDataBindingLinksForControl As Boolean = False
    Dim sSql As String = ""

    Try

      sSql = " UPDATE [POSDataBinding] "
      sSql &= " SET [ReferenceID] = 0, "
      sSql &= " [ReferenceTypeID] = 0 "
      sSql &= " WHERE [ReferenceID] = " & lPOSReferenceID
      sSql &= " AND [ReferenceTypeID] = " & lPOSReferenceTypeID

      bDeletePOSDataBindingLinksForControl = typConnection.dbcConnector.ExecTransaction(sSql)
      If Not bDeletePOSDataBindingLinksForControl Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bDeletePOSDataBindingLinksForControl

  End Function

#End Region

#Region "Insert"

  ''' <summary>
  ''' Insert the POSDataBinding
  ''' </summary>
  ''' <param name="typPOSDataBinding">typed POSDataBinding object</param>
  ''' <param name="typConnection">Connection</param>
  ''' <returns>True if insert succeeds</returns>
  Public Shared Function InsertPOSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding,
                                              ByVal typConnection As IConnectionVars) As Boolean

    Dim bInsertPOSDataBinding As Boolean = False
    Dim sSql As String = ""

    Try

      sSql = GetSQL_Insert_POSDataBinding(typPOSDataBinding, typConnection)

      bInsertPOSDataBinding = typConnection.dbcConnector.ExecTransaction(sSql)
      ' On failure the connector's error is reported and then cleared, so a later call does not
      ' report it again.
      If Not bInsertPOSDataBinding Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      ' An exception here rolls back the connector's transaction before the error is reported.
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bInsertPOSDataBinding

  End Function

#End Region

#Region "Save"

  ''' <summary>
  ''' Saves each item by its State; items in any other state are skipped. The result is False if any
  ''' item acted on fails, and an empty list returns False.
  ''' </summary>
  Public Shared Function SavePOSDataBindings(ByVal lPOSReferenceID As Long, ByVal lPOSReferenceTypeID As Long, ByVal typConnection As IConnectionVars, ByVal lstDataBindings As List(Of cls_POSDataBinding)) As Boolean

    ' bSuccess holds only the result of the last item acted on, while bFailed stays True once any
    ' item has failed.
    Dim bSuccess As Boolean = False
    Dim bFailed As Boolean = False

    Try

      ' Items in any other State, such as Parsed, are skipped.
      For Each pdbItem As cls_POSDataBinding In lstDataBindings
        If pdbItem.State = ePOSObjectState.Added Then
          bSuccess = InsertPOSDataBinding(pdbItem, typConnection)
          bFailed = bFailed OrElse Not bSuccess
        ElseIf pdbItem.State = ePOSObjectState.Modified Then
          bSuccess = UpdatePOSDataBinding(pdbItem, typConnection)
          bFailed = bFailed OrElse Not bSuccess
        ElseIf pdbItem.State = ePOSObjectState.Deleted Then
          bSuccess = DeletePOSDataBinding(pdbItem, typConnection)
          bFailed = bFailed OrElse Not bSuccess
        End If
      Next

      ' With three Added items where the second fails, bFailed is True and the result is False
      ' even though the third succeeded. With an empty list or only Parsed items, bSuccess stays
      ' False and so does the result.
      Return bSuccess AndAlso Not bFailed

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' Reached only after an exception; the result reflects the items handled before it.
    Return bSuccess AndAlso Not bFailed

  End Function

#End Region

#Region "SQL"

  ''' <summary>
  ''' Insert a POSDataBinding
  ''' </summary>
  ''' <param name="typPOSDataBinding">typed POSDataBinding object</param>
  ''' <param name="typConnection">Connection</param>
  ''' <returns>SQL statement to insert a POSDataBinding</returns>
  Public Shared Function GetSQL_Insert_POSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding,
                                                      ByVal typConnection As IConnectionVars) As String
    Dim sSql As String = ""

    Try
      ' The ID column is not written, and the object's LastUpdated is ignored because the
      ' database's getdate() supplies the timestamp.
      With typPOSDataBinding

        sSql = " INSERT INTO [POSDataBinding] "
        sSql += " ( "
        sSql += "  [ReferenceID] "
        sSql += ", [ReferenceTypeID] "
        sSql += ", [ReferencePropertyName] "
        sSql += ", [BindingDataSource] "
        sSql += ", [BindingMember] "
        sSql += ", [LastUpdated] "
        sSql += " ) "
        sSql += " VALUES "
        sSql += " ( "
        ' Numeric fields go in as literals, while the text fields pass through the connector's
        ' Str2SQL before being joined in.
        sSql += "  " & .ReferenceID
        sSql += ", " & .ReferenceTypeID
        sSql += ", " & typConnection.dbcConnector.Str2SQL(.ReferencePropertyName)
        sSql += ", " & typConnection.dbcConnector.Str2SQL(.BindingDataSource)
        sSql += ", " & typConnection.dbcConnector.Str2SQL(.BindingMember)
        sSql += ", getdate() "
        sSql += " ) "

      End With

    Catch ex As Exception
      ' On failure the returned statement becomes, for example, EXEC LogCriticalError
      ' 'GetSQL_Insert_POSDataBinding', so whatever executes the string runs the logging
      ' procedure.
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSql

  End Function

  ''' <summary>
  ''' Update a POSDataBinding
  ''' </summary>
  ''' <param name="typPOSDataBinding">typed POSDataBinding object</param>
  ''' <param name="typConnection">Connection</param>
  ''' <returns>SQL statement to update a POSDataBinding</returns>
  Public Shared Function GetSQL_Update_POSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding,
                                                      ByVal typConnection As IConnectionVars) As String
    Dim sSql As String = ""

    Try

      With typPOSDataBinding

        ' Every column is overwritten, so the object must be fully populated; a blank field
        ' replaces the stored value. For ID 42 the statement ends in WHERE [ID] = 42.
        sSql = " UPDATE [POSDataBinding] "
        sSql += " SET "
        sSql += "  [ReferenceID] = " & .ReferenceID
        sSql += ", [ReferenceTypeID] = " & .ReferenceTypeID
        sSql += ", [ReferencePropertyName] = " & typConnection.dbcConnector.Str2SQL(.ReferencePropertyName)
        sSql += ", [BindingDataSource] = " & typConnection.dbcConnector.Str2SQL(.BindingDataSource)
        sSql += ", [BindingMember] = " & typConnection.dbcConnector.Str2SQL(.BindingMember)
        sSql += ", [LastUpdated] = getdate() "
        sSql += " WHERE "
        sSql += " [ID] "
        sSql += " = "
        sSql &= .ID

      End With

    Catch ex As Exception
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSql

  End Function

  ''' <summary>
  ''' Delete a POSDataBinding
  ''' </summary>
  ''' <param name="typPOSDataBinding">typed POSDataBinding object</param>
  ''' <param name="typConnection">Connection</param>
  ''' <returns>SQL statement to delete a POSDataBinding</returns>
  Public Shared Function GetSQL_Delete_POSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding,
                                                      ByVal typConnection As IConnectionVars) As String

    Dim sSql As String = ""

    Try

      ' Removes the row outright by ID, unlike DeletePOSDataBinding, which zeroes the reference
      ' columns.
      sSql = " DELETE [POSDataBinding] "
      sSql += " WHERE "
      sSql += " [ID] = " & typPOSDataBinding.ID

    Catch ex As Exception
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSql

  End Function

  ''' <summary>
  ''' Builds the SELECT for all POSDataBinding columns in the order Populate_POSDataBindingList
  ''' reads them by name.
  ''' </summary>
  Public Shared Function GetSQL_POSDataBinding(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

    Dim sSql As String = ""
    Try
      sSql = " SELECT " &
             "  [ID] " &
             ", [ReferenceID] " &
             ", [ReferenceTypeID] " &
             ", [ReferencePropertyName] " &
             ", [BindingDataSource] " &
             ", [BindingMember] " &
             ", [LastUpdated] " &
             " FROM [POSDataBinding] "

      ' The condition is appended as given, so it must carry its own leading space and keyword,
      ' such as " WHERE [ID] = 5". An empty condition selects every row.
      sSql &= sCondition

    Catch ex As Exception
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSql

  End Function

#End Region

#End Region

#Region "Get"

  ''' <summary>
  ''' Looks up a single binding by its ID through the clause-based overload below.
  ''' </summary>
  Public Shared Function GetPOSDataBinding(ByVal lPOSDataBindingID As Long, ByVal typConnection As IConnectionVars) As cls_POSDataBinding

    Dim typPOSDataBinding As New cls_POSDataBinding

    Try
      ' The object created above is replaced by the overload's result, which is Nothing if that
      ' overload hit an exception.
      typPOSDataBinding = GetPOSDataBinding(" WHERE [ID] = " & lPOSDataBindingID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typPOSDataBinding

  End Function

  ''' <summary>
  ''' Gives three kinds of result: the first matching row, a new blank object when nothing matches,
  ''' or Nothing after an exception. With several matches, only the first one the query returns is
  ''' used.
  ''' </summary>
  Public Shared Function GetPOSDataBinding(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSDataBinding

    Dim lstPOSDataBindings As New List(Of cls_POSDataBinding)

    Try

      Dim sSql As String = ""
      sSql = GetSQL_POSDataBinding(typConnection, sSearchClause)
      ' Populate reports its own errors and returns an empty list, which then leads to the blank
      ' object below.
      lstPOSDataBindings = Populate_POSDataBindingList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
      If lstPOSDataBindings.Count > 0 Then
        Return lstPOSDataBindings.Item(0)
      Else
        Return New cls_POSDataBinding
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' Reached only from the Catch, since both branches above return.
    Return Nothing

  End Function

#End Region

#Region "Get List"

  ''' <summary>
  ''' Same query path as GetPOSDataBinding but keeps every row. A failure leaves the list created
  ''' above empty, so it never returns Nothing.
  ''' </summary>
  Public Shared Function GetPOSDataBindingList(ByVal sSearchClause As String,
                                               ByVal typConnection As IConnectionVars) As List(Of cls_POSDataBinding)

    Dim lstPOSDataBindings As New List(Of cls_POSDataBinding)

    Try

      Dim sSql As String = ""
      sSql = GetSQL_POSDataBinding(typConnection, sSearchClause)
      lstPOSDataBindings = Populate_POSDataBindingList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstPOSDataBindings

  End Function


#End Region

End Class
