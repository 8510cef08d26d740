' Maps rows of the StockReOrderWarehouse table, each pairing a StockReOrderID with a WarehouseID,
' to and from cls_StockReOrderWarehouse objects. Reads go through GetSQL_StockReOrderWarehouse to
' build the SELECT, then through the connection's GetDataSet, then
' Populate_StockReOrderWarehouseList to turn rows into objects. Saving replaces all of a
' re-order's warehouse rows: it deletes every row for the re-order's ID, then runs one INSERT from
' GetSQL_Insert_StockReOrderWarehouse per item. Each method reports exceptions through the
' connection's chlHandler instead of throwing. It then returns a fallback: an empty or partial
' list, False, Nothing, or a LogCriticalError statement in place of the SQL.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsStockReOrderWarehouse

  ''' <summary>
  ''' Builds one new object per row of the dataset's first table. The list is returned even on
  ''' failure, so callers get an empty or partial list rather than an exception.
  ''' </summary>
  Public Shared Function Populate_StockReOrderWarehouseList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_StockReOrderWarehouse)

    Dim lstReturnList As New List(Of cls_StockReOrderWarehouse)

    Try
      ' Only a False emptiness result lets the loop run. An error result is reported, and any
      ' other result returns the empty list without a message.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.NonFunctionErrorReturn
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                               typConnection.dbcConnector.GetErrorException(), _
                                               MsgBoxStyle.Critical)
          Exit Try
        Case TrueFalseErrorType.False
          'Procedure continues
        Case Else
          Exit Try
      End Select

      ' Only Tables(0) is read; any further tables in the dataset are ignored.
      With dtsDataset.Tables(0)
        For Each Row As DataRow In .Rows
          'This loop will set the data from each row in one 
          'StockReOrderWarehouses object and then add that object to a list.
          'Each iteration of the loop will create a new object.

          Dim typStockReOrderWarehouse As New cls_StockReOrderWarehouse

          ' Each row must have ID, StockReOrderID and WarehouseID columns convertible to the
          ' object's types. A missing column or DBNull value jumps to the Catch, and the objects
          ' from earlier rows are still returned.
          typStockReOrderWarehouse.ID = Row("ID")

          typStockReOrderWarehouse.StockReOrderID = Row("StockReOrderID")

          typStockReOrderWarehouse.WarehouseID = Row("WarehouseID")


          lstReturnList.Add(typStockReOrderWarehouse)
        Next
      End With

    Catch ex As Exception

      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)

    End Try

    Return lstReturnList

  End Function

  ''' <summary>
  ''' Replaces the re-order's warehouse rows with its Warehouses collection. Returns True only if
  ''' the DELETE and every INSERT report success. With an empty collection, the result is just the
  ''' DELETE's result, which clears all rows.
  ''' </summary>
  Public Shared Function SaveStockReOrderWarehouses(ByVal typStockReOrder As cls_StockReOrder, ByVal typConnection As IConnectionVars) As Boolean

    Dim blnResult As Boolean = False

    Try

      ' Deleting first means a repeated save does not leave duplicate rows for the same re-order.
      Dim strSQLString As String = "DELETE FROM StockReOrderWarehouse WHERE StockReOrderID = " & typStockReOrder.ID

      blnResult = typConnection.dbcConnector.ExecTransaction(strSQLString)

      If Not blnResult Then
        ' If the DELETE fails, no INSERT is attempted and False is returned.
        Exit Try
      End If

      For Each typItem As cls_StockReOrderWarehouse In typStockReOrder.Warehouses
        ' Each item is stamped with the parent's ID before its INSERT is built, so the child rows
        ' always point at this re-order.
        typItem.StockReOrderID = typStockReOrder.ID
        strSQLString = GetSQL_Insert_StockReOrderWarehouse(typItem, typConnection)
        blnResult = typConnection.dbcConnector.ExecTransaction(strSQLString)
        If Not blnResult Then
          ' Stops at the first failed INSERT. The DELETE and earlier INSERTs were already sent as
          ' separate ExecTransaction calls, and False is returned.
          Exit For
        End If
      Next

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try


    Return blnResult

  End Function

#Region "StockReOrderWarehouse SQL"
  ''' <summary>
  ''' The ID column is left out, so it is not supplied by this statement. For StockReOrderID 12 and
  ''' WarehouseID 3, the values part reads "VALUES ( 12, 3 )".
  ''' </summary>
  Public Shared Function GetSQL_Insert_StockReOrderWarehouse(ByVal typStockReOrderWarehouse As cls_StockReOrderWarehouse, ByVal typConnection As IConnectionVars) As String

    Dim strSQLString As String = ""
    Try
      With typStockReOrderWarehouse
        strSQLString = " INSERT INTO [StockReOrderWarehouse] "
        strSQLString = strSQLString & " ( "
        strSQLString = strSQLString & "  [StockReOrderID] "
        strSQLString = strSQLString & ", [WarehouseID] "
        strSQLString = strSQLString & " ) "
        strSQLString = strSQLString & " VALUES "
        strSQLString = strSQLString & " ( "
        strSQLString = strSQLString & "  " & .StockReOrderID
        strSQLString = strSQLString & ", " & .WarehouseID
        strSQLString = strSQLString & " ) "
      End With
    Catch ex As Exception
      ' On failure, the caller receives an EXEC LogCriticalError statement naming this method
      ' instead of the INSERT, so executing the result still does something.
      strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
    End Try
    Return strSQLString
  End Function

  ''' <summary>
  ''' Overwrites both foreign-key columns of the single row whose ID matches the object's ID.
  ''' </summary>
  Public Shared Function GetSQL_Update_StockReOrderWarehouse(ByVal typStockReOrderWarehouse As cls_StockReOrderWarehouse, ByVal typConnection As IConnectionVars) As String

    Dim strSQLString As String = ""

    Try
      With typStockReOrderWarehouse
        strSQLString = " UPDATE [StockReOrderWarehouse] "
        strSQLString = strSQLString & " SET "
        strSQLString = strSQLString & " [StockReOrderID] = " & .StockReOrderID
        strSQLString = strSQLString & ", [WarehouseID] = " & .WarehouseID
        strSQLString = strSQLString & " WHERE "
        strSQLString = strSQLString & " [ID] "
        strSQLString = strSQLString & " = "
        strSQLString = strSQLString & .ID
      End With
    Catch ex As Exception
      strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
    End Try
    Return strSQLString
  End Function

  ''' <summary>
  ''' Removes one row by its own ID, unlike the save path, which deletes by StockReOrderID.
  ''' </summary>
  Public Shared Function GetSQL_Delete_StockReOrderWarehouse(ByVal typStockReOrderWarehouse As cls_StockReOrderWarehouse, ByVal typConnection As IConnectionVars) As String

    Dim strSQLString As String

    Try
      strSQLString = " DELETE [StockReOrderWarehouse] "
      strSQLString = strSQLString & " WHERE "
      strSQLString = strSQLString & " [ID] = " & typStockReOrderWarehouse.ID
    Catch ex As Exception
      strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
    End Try
    Return strSQLString
  End Function

  ''' <summary>
  ''' sCondition is appended directly after the FROM clause, so it must start with a space and
  ''' contain its own WHERE or ORDER BY. An empty condition selects every row.
  ''' </summary>
  Public Shared Function GetSQL_StockReOrderWarehouse(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

    Dim strSQLString As String
    Try
      strSQLString = " SELECT "
      strSQLString = strSQLString & "  [ID] "
      strSQLString = strSQLString & ", [StockReOrderID] "
      strSQLString = strSQLString & ", [WarehouseID] "
      strSQLString = strSQLString & " FROM [StockReOrderWarehouse] "
      strSQLString = strSQLString & sCondition
    Catch ex As Exception
      strSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
    End Try

    Return strSQLString
  End Function
  ''' <summary>
  ''' Passes a string, so this call resolves to the string overload. An ID of 5 becomes " WHERE [ID]
  ''' = 5". The new object created here is replaced by whatever that overload returns, Nothing
  ''' included.
  ''' </summary>
  Public Shared Function GetStockReOrderWarehouse(ByVal lStockReOrderWarehouseID As Long, ByVal typConnection As IConnectionVars) As cls_StockReOrderWarehouse

    Dim typResult As New cls_StockReOrderWarehouse
    Try
      typResult = GetStockReOrderWarehouse(" WHERE [ID] = " & lStockReOrderWarehouseID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                                       ex, _
                                                       MsgBoxStyle.Critical)
    End Try
    Return typResult
  End Function
  ''' <summary>
  ''' Returns only the first matching row; any further matches are dropped.
  ''' </summary>
  Public Shared Function GetStockReOrderWarehouse(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_StockReOrderWarehouse
    Try
      Dim sSQLString As String = GetSQL_StockReOrderWarehouse(typConnection, sSearchClause)
      Dim lstStockReOrderWarehouseList As List(Of cls_StockReOrderWarehouse) = Populate_StockReOrderWarehouseList(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)

      If lstStockReOrderWarehouseList.Count > 0 Then
        Return lstStockReOrderWarehouseList(0)
      End If

      ' No match gives a fresh default object rather than Nothing, so callers can tell "not found"
      ' apart from an error.
      Return New cls_StockReOrderWarehouse
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                       ex,
                                                       MsgBoxStyle.Critical)
    End Try
    ' Reached only when an exception reaches the handler above.
    Return Nothing
  End Function
  ''' <summary>
  ''' Same query path as the single-row lookup, but keeps every row. It returns an empty list on
  ''' failure.
  ''' </summary>
  Public Shared Function GetStockReOrderWarehouseList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_StockReOrderWarehouse)

    Dim lstStockReOrderWarehouseList As New List(Of cls_StockReOrderWarehouse)

    Try
      Dim sSQLString As String = GetSQL_StockReOrderWarehouse(typConnection, sSearchClause)

      lstStockReOrderWarehouseList = Populate_StockReOrderWarehouseList(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
    End Try
    Return lstStockReOrderWarehouseList

  End Function

#End Region


End Class
