''' <summary>
''' Shared data-access methods for parked sales orders. None of them throws to the caller: every
''' failure is passed to chlHandler.Err_Handler, and the method returns False, an empty string, an
''' empty list or an empty entity.
''' </summary>
Public Class clsPOSParkedSalesOrder
#Region "Methods"
  ' --------------------------------------------------------------------------------
  ' <summary>
  '     Creates list of cls_POSParkedSalesOrder objects from a dataset. Each dataset
  '     row identifies an object with its ID.</summary>
  ' --------------------------------------------------------------------------------
  Public Shared Function Populate_POSParkedSalesOrderList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of LANTAVIA.Entities.cls_POSParkedSalesOrder)

    ' The list is created before the Try, so callers always get a list, never Nothing. If a row
    ' fails to convert, the rows added before it are still returned.
    Dim olstPOSParkedSalesOrderList As New List(Of LANTAVIA.Entities.cls_POSParkedSalesOrder)
    Dim enmTrueFalse As LANTAVIA.Enums.TrueFalseErrorType

    Try
      '1-Check input data
      enmTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      ' Only a non-empty dataset (False) is scanned. ErrorFound is logged, while Undefined and
      ' True (empty) return the empty list without logging anything.
      Select Case enmTrueFalse
        Case LANTAVIA.Enums.TrueFalseErrorType.ErrorFound
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
          Exit Try
        Case LANTAVIA.Enums.TrueFalseErrorType.Undefined
          Exit Try
        Case LANTAVIA.Enums.TrueFalseErrorType.True
          Exit Try
      End Select

      '2-Scan dataset
      With dtsDataset.Tables(iRow)
          ' iRow is a table index within the dataset, not a row index. The default 0 means the
          ' first table.
          For Each typRow As DataRow In .Rows

              Dim typPOSParkedSalesOrder As New LANTAVIA.Entities.cls_POSParkedSalesOrder

              ' These column names must match the aliases in GetSQL_POSParkedSalesOrder, including
              ' EmployeeName and SalesOrderNo from the joins. CLng, CInt and CStr throw on DBNull,
              ' which ends the scan through the Catch.
              typPOSParkedSalesOrder.ID = CLng(typRow.Item("ID"))
              typPOSParkedSalesOrder.MachineName = typRow.Item("MachineName").ToString
              typPOSParkedSalesOrder.EmployeeID = CInt(typRow.Item("EmployeeID"))
              typPOSParkedSalesOrder.EmployeeName = CStr(typRow.Item("EmployeeName"))
              typPOSParkedSalesOrder.SalesOrderID = CInt(typRow.Item("SalesOrderID"))
              typPOSParkedSalesOrder.SalesOrderNo = CStr(typRow.Item("SalesOrderNo"))

              ' ParkedDateTime is the only column that may be NULL. When it is, the entity keeps
              ' its default value.
              If Not IsDBNull(typRow.Item("ParkedDateTime")) Then
                  typPOSParkedSalesOrder.ParkedDateTime = CDate(typRow.Item("ParkedDateTime"))
              End If

            olstPOSParkedSalesOrderList.Add(typPOSParkedSalesOrder)
            typPOSParkedSalesOrder = Nothing
          Next
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    '4-Return list
    Return (olstPOSParkedSalesOrderList)

  End Function

  ' ---------------------------------------------------------------------------------
  ' <summary>
  '     Updates POSParkedSalesOrder on db.</summary>
  ' <param name="typPOSParkedSalesOrder">PointOfSale entity (cls_POSParkedSalesOrder object).</param>
  ' <returns>
  '     - TRUE if update succeeds,
  '     - FALSE otherwise.</returns>
  ' ---------------------------------------------------------------------------------
  Public Shared Function UpdatePOSParkedSalesOrder(ByVal typPOSParkedSalesOrder As LANTAVIA.Entities.cls_POSParkedSalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim blnResult As Boolean = False

    Try
      '1-Declare variables
      Dim strSQL As String = ""

      '2-Begin transaction
      typConnection.dbcConnector.BeginTransaction()

      '3-Update record
      strSQL = GetSQL_Update_POSParkedSalesOrder(typPOSParkedSalesOrder, typConnection)
      ' The statement runs inside the transaction opened above. Commit is tried only if it
      ' succeeds, and a failed commit takes the same rollback path as a failed statement.
      blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)

      '4-Commit and exit if ok, otherwise rollback
      If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction()
      If Not blnResult Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If

    Catch ex As Exception
      ' Exceptions from building the SQL or from the connector also roll back before being logged.
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    '7-Return result
    Return (blnResult)

  End Function

  ' -----------------------------------------------------------------------------------
  ' <summary>
  '     Add new POSParkedSalesOrder to db.</summary>
  ' <param name="typPOSParkedSalesOrder">PointOfSale entity (cls_POSParkedSalesOrder object).</param>
  ' <returns>
  '     - TRUE if insert succeeds,
  '     - FALSE otherwise.</returns>
  ' -----------------------------------------------------------------------------------
  Public Shared Function InsertPOSParkedSalesOrder(ByVal typPOSParkedSalesOrder As LANTAVIA.Entities.cls_POSParkedSalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim blnResult As Boolean = False

    Try
      '1-Declare variables
      Dim strSQL As String = ""

      '2-Begin trasaction
      typConnection.dbcConnector.BeginTransaction()

      '3-Add record
      strSQL = GetSQL_Insert_POSParkedSalesOrder(typPOSParkedSalesOrder, typConnection)
      ' If MachineName is empty, the builder returns an empty string, and that empty string is
      ' what gets executed here.
      blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)

      '4-Commit and exit if ok, otherwise rollback
      If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction()
      If Not blnResult Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        ' After logging, the connector's stored error is cleared.
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    '7-Return result
    Return (blnResult)

  End Function

  ' --------------------------------------------------------------------------------
  ' <summary>
  '     POSParkedSalesOrder remove function.</summary>
  ' <param name="typPOSParkedSalesOrder">PointOfSale entity (cls_POSParkedSalesOrder object).</param>
  ' <returns>
  '     - TRUE if delete succeeds,
  '     - FALSE otherwise.</returns>
  ' --------------------------------------------------------------------------------
  Public Shared Function DeletePOSParkedSalesOrder(ByVal typPOSParkedSalesOrder As LANTAVIA.Entities.cls_POSParkedSalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim blnResult As Boolean = False

    Try
      '1-Declare variables
      Dim strSQL As String = ""

      '2-Begin trasaction
      typConnection.dbcConnector.BeginTransaction()

      '3-Delete record
      strSQL = GetSQL_Delete_POSParkedSalesOrder(typPOSParkedSalesOrder, typConnection)
      blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)

      '4-Commit and exit if ok, otherwise rollback
      If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction()
      If Not blnResult Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    '7-Return result
    Return (blnResult)

  End Function

#End Region

#Region "User Defined Methods - POSParkedSalesOrder"
  ' -----------------------------------------------------------------------------------
  ' <summary>
  '     Creates SQL instructions to add new a POSParkedSalesOrder.</summary>
  ' <param name="typPOSParkedSalesOrder">PointOfSale entity (cls_POSParkedSalesOrder object).</param>
  ' <returns>Query string - Empty string if validation fails.</returns>
  ' -----------------------------------------------------------------------------------
  Public Shared Function GetSQL_Insert_POSParkedSalesOrder(ByVal typPOSParkedSalesOrder As LANTAVIA.Entities.cls_POSParkedSalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    ' The result stays empty when validation fails.
    Dim strResult As String = ""

    Try
      With typPOSParkedSalesOrder
        'Validate required fields
        If .MachineName = "" Then
          ' MachineName is the only field validated. Ids and the date are written as they are.
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[MachineName] cannot be empty.", vbCritical)
          Exit Try
        End If

        ' For example, MachineName "TILL1", EmployeeID 5 and SalesOrderID 42 give "INSERT INTO
        ' [POSParkedSalesOrder] ( [MachineName], [EmployeeID], [SalesOrderID], [ParkedDateTime] )
        ' VALUES ( Str2SQL("TILL1"), 5, 42, Date2SQL(...) )". ID is not in the column list.
        strResult = " INSERT INTO [POSParkedSalesOrder] "
        strResult &= " ( "
        strResult &= "  [MachineName] "
        strResult &= ", [EmployeeID] "
        strResult &= ", [SalesOrderID] "
        strResult &= ", [ParkedDateTime] "
        strResult &= " ) "
        strResult &= " VALUES "
        strResult &= " ( "
        ' Text and date go through Str2SQL and Date2SQL. The numeric ids are concatenated directly
        ' as their string form.
        strResult &= "  " & typConnection.dbcConnector.Str2SQL(.MachineName)
        strResult &= ", " & .EmployeeID
        strResult &= ", " & .SalesOrderID
        strResult &= ", " & typConnection.dbcConnector.Date2SQL(.ParkedDateTime)
        strResult &= " ) "
      End With

    Catch ex As Exception
      ' On an exception, the caller gets a statement instead of a half-built insert. For example,
      ' it gets "EXEC LogCriticalError 'GetSQL_Insert_POSParkedSalesOrder'".
      strResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    Return (strResult)

  End Function

  ' -----------------------------------------------------------------------------------
  ' <summary>
  '     Creates SQL instructions to update a POSParkedSalesOrder.</summary>
  ' <param name="typPOSParkedSalesOrder">PointOfSale entity (cls_POSParkedSalesOrder object).</param>
  ' <returns>Query string - Empty string if validation fails.</returns>
  ' -----------------------------------------------------------------------------------
  Public Shared Function GetSQL_Update_POSParkedSalesOrder(ByVal typPOSParkedSalesOrder As LANTAVIA.Entities.cls_POSParkedSalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strResult As String = ""

    Try
      With typPOSParkedSalesOrder
        'Validate required fields
        If .MachineName = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[MachineName] cannot be empty.", vbCritical)
          Exit Try
        End If

        ' All four columns are overwritten, so every field of the entity must hold its intended
        ' value, not only the changed ones.
        strResult = " UPDATE [POSParkedSalesOrder] "
        strResult &= " SET "
        strResult &= "  [MachineName] = " & typConnection.dbcConnector.Str2SQL(.MachineName)
        strResult &= ", [EmployeeID] = " & .EmployeeID
        strResult &= ", [SalesOrderID] = " & .SalesOrderID
        strResult &= ", [ParkedDateTime] = " & typConnection.dbcConnector.Date2SQL(.ParkedDateTime)
        strResult &= " WHERE "
        strResult &= " [ID] "
        strResult &= " = "
        ' The Long ID is appended as text. For example, ID 7 ends the statement with " WHERE  [ID]
        ' =  7 ".
        strResult &= .ID
      End With

    Catch ex As Exception
      strResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    Return (strResult)

  End Function

  ' ------------------------------------------------------------------------------------
  ' <summary>
  '     Creates SQL instructions to delete a POSParkedSalesOrder, given its ID.</summary>
  ' <param name="typPOSParkedSalesOrder">PointOfSale entity (cls_POSParkedSalesOrder object).</param>
  ' <returns>Query string.</returns>
  ' ------------------------------------------------------------------------------------

  Public Shared Function GetSQL_Delete_POSParkedSalesOrder(ByVal typPOSParkedSalesOrder As LANTAVIA.Entities.cls_POSParkedSalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strResult As String = ""

    Try
      ' There is no validation here. The record is identified by ID alone.
      strResult = " DELETE [POSParkedSalesOrder] "
      strResult &= " WHERE "
      strResult &= " [ID] = " & typPOSParkedSalesOrder.ID
    Catch ex As Exception
      strResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    Return (strResult)

  End Function

    ' --------------------------------------------------------------------
    ' <summary>
    '     Creates SQL instructions to query db and get record set.</summary>
    ' <param name="typConnection">Connection object</param>
    ' <param name="sCondition">Optional query condition (string)</param>
    ' <returns>Query string.</returns>
    ' --------------------------------------------------------------------
    Public Shared Function GetSQL_POSParkedSalesOrder(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strResult As String = ""

        Try
            '1-Fields
            strResult = " SELECT "
            ' The aliases EmployeeName and SalesOrderNo are the names
            ' Populate_POSParkedSalesOrderList reads.
            strResult &= "  [ppso].[ID] "
            strResult &= ", [ppso].[MachineName] "
            strResult &= ", [ppso].[EmployeeID] "
            strResult &= ", [e].[Name] AS [EmployeeName]"
            strResult &= ", [ppso].[SalesOrderID] "
            strResult &= ", [so].[OrderNo] AS [SalesOrderNo]"
            strResult &= ", [ppso].[ParkedDateTime] "

            '2-From
            strResult &= " FROM [POSParkedSalesOrder] [ppso]"
            strResult &= " INNER JOIN [Employee] [e] on [e].[ID] = [ppso].[EmployeeID]"
            ' With INNER JOINs, a parked order whose Employee or SalesOrder row is missing is not
            ' returned. sCondition is appended verbatim after the joins, so it must begin with a
            ' space and a keyword such as WHERE. It may use the aliases ppso, e and so.
            strResult &= " INNER JOIN [SalesOrder] [so] on [so].[ID] = [ppso].[SalesOrderID]"

            '3-Conditions
            strResult &= sCondition

        Catch ex As Exception
            strResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return (strResult)

    End Function

  ' -------------------------------------------------------------------------------------
  ' <summary>
  '     Search db for POSParkedSalesOrder given its ID and returns related entity.</summary>
  ' <param name="lPOSParkedSalesOrderID">POSParkedSalesOrder unique ID</param>
  ' <returns>cls_POSParkedSalesOrder object - Empty object if record doesn't exist</returns>
  ' -------------------------------------------------------------------------------------
  Public Shared Function GetPOSParkedSalesOrder(ByVal lPOSParkedSalesOrderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_POSParkedSalesOrder

    'Temps
    Dim typResult As New LANTAVIA.Entities.cls_POSParkedSalesOrder

    Try
      ' The result of the clause overload is returned as it is, including Nothing on error.
      Return (GetPOSParkedSalesOrder(" WHERE [ppso].[ID] = " & lPOSParkedSalesOrderID, typConnection))

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    ' This is reached only if building the clause or the call throws. It returns an empty entity.
    Return (typResult)

  End Function

    ' --------------------------------------------------------------------
    ' Search db for POSParkedSalesOrder given search clause.
    '
    ' Calls: 
    '       - GetSQL_POSParkedSalesOrder 
    '       - Populate_POSParkedSalesOrderList
    '       - GetDataSet
    '
    ' Arguments:
    '       - Search clause. 
    '       - ConnectionVars 
    '
    ' Returns:
    '       - First matching cls_POSParkedSalesOrder object - Success.
    '       - Empty cls_POSParkedSalesOrder object - No matching records.
    '       - Nothing - Errors occur.
    ' --------------------------------------------------------------------
    Public Shared Function GetPOSParkedSalesOrder(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_POSParkedSalesOrder

        'Temps
        Dim typResult As LANTAVIA.Entities.cls_POSParkedSalesOrder = Nothing
        ' The result stays Nothing only if an exception escapes to the Catch below.
        Dim olstPOSParkedSalesOrders As New List(Of LANTAVIA.Entities.cls_POSParkedSalesOrder)
        Dim strSQL As String = ""

        Try
            '1-Get SQL string
            strSQL = GetSQL_POSParkedSalesOrder(typConnection, sSearchClause)

            '2-Get list of posparkedsalesorder that meet conditions
            olstPOSParkedSalesOrders = Populate_POSParkedSalesOrderList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            ' When several rows match, only the first one in query order is used, and the rest are
            ' ignored. Errors inside Populate_POSParkedSalesOrderList are logged there and yield
            ' an empty list, so they show up here as an empty entity, not as Nothing.
            If olstPOSParkedSalesOrders.Count > 0 Then
                '3-Get single POSParkedSalesOrder
                typResult = olstPOSParkedSalesOrders(0)
            Else
                typResult = New LANTAVIA.Entities.cls_POSParkedSalesOrder
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        '4-Return result
        Return (typResult)

    End Function

  ' -------------------------------------------------------------------------------------
  ' <summary>
  '     Search db for POSParkedSalesOrder given search clause and returns related entities 
  '     collection.</summary>
  ' <param name="sSearchClause">Search clause (string)</param>
  ' <returns>Collection of cls_POSParkedSalesOrder objects - Empty collection if errors occur or no matching records found.</returns>
  Public Shared Function GetPOSParkedSalesOrderList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_POSParkedSalesOrder)

    'Temps
    Dim olstPOSParkedSalesOrders As New List(Of LANTAVIA.Entities.cls_POSParkedSalesOrder)

    ' On an exception, the empty list created above is returned.
    Try
      '1-Get SQL string
      Dim strSQL As String = ""
      strSQL = GetSQL_POSParkedSalesOrder(typConnection, sSearchClause)

      '2-Get list of POSParkedSalesOrders that meet conditions
      olstPOSParkedSalesOrders = Populate_POSParkedSalesOrderList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
    End Try

    '4-Return result
    Return (olstPOSParkedSalesOrders)

  End Function

  ' ----------------------------------------------------------------------------------------------
  ' <summary>
  '     Checks if POSParkedSalesOrder exist given its machine name and returns result.</summary>
  ' <param name="sCode">POSParkedSalesOrder machine name.</param>
  ' <param name="lExceptID">Optional except ID, default to 0.</param>
  ' <returns>
  '     - TRUE POSParkedSalesOrder exist,
  '     - FALSE otherwise</returns>
  ' ----------------------------------------------------------------------------------------------

  Public Shared Function IsExist_POSParkedSalesOrder(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

    'Temps
    Dim blnResult As Boolean = False

        Try
            '1-Build sql statement
            Dim strSQL As String = ""
            ' lExceptID excludes one record, so an existing row can be checked against the others.
            ' For example, "TILL1" with 7 adds " WHERE [MachineName] = Str2SQL("TILL1") AND
            ' [ppso].[ID] <> 7". The default 0 excludes nothing unless a row has ID 0. The joined query
            ' applies, so rows lacking an Employee or SalesOrder match do not count.
            strSQL = GetSQL_POSParkedSalesOrder(typConnection, " WHERE [MachineName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ppso].[ID] <> " & lExceptID)

            '2-Run query and check if empty
            Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim enmTrueFalse As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typDataset)
            ' False from DatasetIsEmpty means rows exist, so the method returns True. An error is
            ' logged and reported as not existing. Undefined falls through to blnResult, which is
            ' False.
            Select Case enmTrueFalse
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorFound
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return (False)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return (True)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return (False)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return (blnResult)

  End Function

#End Region

End Class
