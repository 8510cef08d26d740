' Reads, writes and checks minimum sales order rules stored in WMS_MinSalesOrder. Each rule is
' keyed by customer group, customer, product group and product, and applies between EffectiveFrom
' and EffectiveTo. Inserting a rule or changing its Active flag keeps the active periods for one
' key back to back: UpdatePreviousRecord closes or extends the earlier period, and
' GetEffectiveToDate ends the current one the day before the next period starts. The GetSQL_*
' functions build the statements as text, dbcConnector runs them, and Populate_WMS_MinSalesOrder
' maps one returned row to an object. ValidateMinSalesOrder totals a sales order by product, by
' product group and overall, checks those totals against the rules in effect on the order date,
' and uses MinSalesOrderContinue to show messages and decide whether to go on.
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports AdvancedTextBox
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports CommonLibrary

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' GetDetails is the only instance member, used through iGetDetails. All other members are Shared
''' and take the connection as a parameter, so the class keeps no state between calls.
''' </summary>
Public Class clsMinSalesOrder
  Implements iGetDetails

#Region "Populate"

  ''' <summary>
  ''' Maps row lRow of the first table to a new object. If the dataset is empty or an error occurs,
  ''' it returns an object that was never filled. Callers such as UpdatePreviousRecord and
  ''' GetEffectiveToDate treat an ID that is not above zero as "not found". lRow must be within the
  ''' row count; otherwise the exception is caught and the object returned may be only partly
  ''' filled.
  ''' </summary>
  Public Shared Function Populate_WMS_MinSalesOrder(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_MinSalesOrder
    Dim typWMS_MinSalesOrder = New cls_WMS_MinSalesOrder
    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.False
          With dtsDataset.Tables(0).Rows(lRow)
            typWMS_MinSalesOrder.ID = .Item("ID")
            typWMS_MinSalesOrder.CustomerGroupID = .Item("CustomerGroupID")
            typWMS_MinSalesOrder.CustomerID = .Item("CustomerID")
            typWMS_MinSalesOrder.ProductGroupID = .Item("ProductGroupID")
            typWMS_MinSalesOrder.ProductID = .Item("ProductID")
            typWMS_MinSalesOrder.Quantity = .Item("Quantity")
            typWMS_MinSalesOrder.Multiple = .Item("Multiple")
            typWMS_MinSalesOrder.Value = .Item("Value")
            typWMS_MinSalesOrder.Weight = .Item("Weight")
            ' A NULL date is skipped, so the property keeps whatever the new object already held
            ' rather than receiving DBNull.
            If Not IsDBNull(.Item("EffectiveFrom")) Then typWMS_MinSalesOrder.EffectiveFrom = .Item("EffectiveFrom")
            If Not IsDBNull(.Item("EffectiveTo")) Then typWMS_MinSalesOrder.EffectiveTo = .Item("EffectiveTo")
            typWMS_MinSalesOrder.Active = .Item("Active")
            ' Records the Active value as read. UpdateWMS_MinSalesOrder compares this copy with
            ' Active to find out whether the flag was toggled since loading.
            typWMS_MinSalesOrder._OrigActive = .Item("Active")
          End With
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typWMS_MinSalesOrder
  End Function

#End Region
#Region "Update"

  ''' <summary>
  ''' Writes all columns by ID. If Active was toggled since loading, it first fixes up the
  ''' neighbouring periods. Returns the ExecSQL result, which is False after any caught failure.
  ''' </summary>
  Public Shared Function UpdateWMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As IConnectionVars) As Boolean
    Dim bTransaction As Boolean = False
    Try
      Dim sSQL As String = ""

      If typWMS_MinSalesOrder._OrigActive <> typWMS_MinSalesOrder.Active Then
        ' When the record is being activated, the previous active period is closed the day before
        ' this record's EffectiveFrom. When it is being deactivated, the previous period takes
        ' over this record's EffectiveTo, so the gap this record leaves is covered.
        Call UpdatePreviousRecord(typWMS_MinSalesOrder, False, typConnection)
        If typWMS_MinSalesOrder.Active Then
          ' A reactivated record gets its end date again from the next active period, because its
          ' old EffectiveTo may have been overwritten while it was inactive.
          typWMS_MinSalesOrder.EffectiveTo = GetEffectiveToDate(typWMS_MinSalesOrder, typConnection)
        End If
      End If

      sSQL = GetSQL_Update_WMS_MinSalesOrder(typWMS_MinSalesOrder, typConnection)

      bTransaction = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bTransaction Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bTransaction
  End Function

  ''' <summary>
  ''' The order of steps matters. The previous period is closed first, then the new end date is
  ''' computed, then the row is inserted. Example: active periods start on days D1 and D3, and a
  ''' rule starting on D2 between them is inserted. The D1 period ends at DateEndofDay of D2 minus
  ''' one day, and the new row ends at DateEndofDay of D3 minus one day.
  ''' </summary>
  Public Shared Function InsertWMS_MinSalesOrder(ByVal typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, ByVal typConnection As IConnectionVars) As Boolean
    Dim bTransaction As Boolean = False
    Try
      Dim sSQL As String = ""

      ' bInsert True always closes the previous period the day before the new EffectiveFrom,
      ' whatever the new record's Active value.
      UpdatePreviousRecord(typWMS_MinSalesOrder, True, typConnection)

      typWMS_MinSalesOrder.EffectiveTo = GetEffectiveToDate(typWMS_MinSalesOrder, typConnection)

      sSQL = GetSQL_Insert_WMS_MinSalesOrder(typWMS_MinSalesOrder, typConnection)

      bTransaction = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bTransaction Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bTransaction
  End Function

  ''' <summary>
  ''' Finds the active record with the same four keys and the latest EffectiveFrom strictly before
  ''' this one. It then sets that record's EffectiveTo and saves it. Nothing is changed if no such
  ''' record exists.
  ''' </summary>
  Public Shared Sub UpdatePreviousRecord(typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, bInsert As Boolean, typConnection As IConnectionVars)
    Try
      Dim typPreviousWMS_MinSalesOrder As cls_WMS_MinSalesOrder = clsMinSalesOrder.GetWMS_MinSalesOrder(typWMS_MinSalesOrder, True, typConnection)
      If typPreviousWMS_MinSalesOrder.ID > 0 Then
        If bInsert Or typWMS_MinSalesOrder.Active Then
          ' The new end is the end of the day before this record starts, so the two periods
          ' neither overlap nor leave a day uncovered.
          typPreviousWMS_MinSalesOrder.EffectiveTo = clsCommonFunctions.DateEndofDay(typWMS_MinSalesOrder.EffectiveFrom.AddDays(-1), typConnection)
        Else
          ' Used only when a record is deactivated through an update. The earlier period stretches
          ' to wherever this record ended.
          typPreviousWMS_MinSalesOrder.EffectiveTo = typWMS_MinSalesOrder.EffectiveTo
        End If
        ' This does not recurse further. The loaded record's _OrigActive and Active come from the
        ' same column, so UpdateWMS_MinSalesOrder sees no toggle and only writes the row.
        Call clsMinSalesOrder.UpdateWMS_MinSalesOrder(typPreviousWMS_MinSalesOrder, typConnection)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the end of the day before the next active period with the same keys starts. If no
  ''' later period exists, it returns a fixed far-future date.
  ''' </summary>
  Friend Shared Function GetEffectiveToDate(typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, typConnection As IConnectionVars) As Date
    Try
      Dim dteMaxDate As Date = New Date(9998, 12, 31, 23, 59, 59)
      ' bPrevious False selects the earliest active record whose EffectiveFrom is strictly after
      ' this record's.
      Dim typNextWMS_MinSalesOrder As cls_WMS_MinSalesOrder = GetWMS_MinSalesOrder(typWMS_MinSalesOrder, False, typConnection)
      If typNextWMS_MinSalesOrder.ID > 0 Then
        ' Found a WMS_MinSalesOrder exists as the next in date sequence
        GetEffectiveToDate = clsCommonFunctions.DateEndofDay(typNextWMS_MinSalesOrder.EffectiveFrom.AddDays(-1), typConnection)
      Else
        ' Didn't find another WMS_MinSalesOrder exists after the current WMS_MinSalesOrder
        GetEffectiveToDate = dteMaxDate
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

#End Region
#Region "SQL Commands"

  ''' <summary>
  ''' Builds the INSERT by concatenating property values into the text. ID is not in the column
  ''' list, so the database supplies it.
  ''' </summary>
  Public Shared Function GetSQL_Insert_WMS_MinSalesOrder(typWMS_MinSalesOrder As cls_WMS_MinSalesOrder,
                                                      typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typWMS_MinSalesOrder
        sSQL = " INSERT INTO [WMS_MinSalesOrder] "
        sSQL += " ( "
        sSQL += "  [CustomerGroupID] "
        sSQL += ", [CustomerID] "
        sSQL += ", [ProductGroupID] "
        sSQL += ", [ProductID] "
        sSQL += ", [Quantity] "
        sSQL += ", [Multiple] "
        sSQL += ", [Value] "
        sSQL += ", [Weight] "
        sSQL += ", [EffectiveFrom] "
        sSQL += ", [EffectiveTo] "
        sSQL += ", [Active] "
        sSQL += " ) "
        sSQL += " VALUES "
        sSQL += " ( "
        sSQL += "  " & .CustomerGroupID
        sSQL += ", " & .CustomerID
        sSQL += ", " & .ProductGroupID
        sSQL += ", " & .ProductID
        sSQL += ", " & .Quantity
        sSQL += ", " & .Multiple
        sSQL += ", " & .Value
        sSQL += ", " & .Weight
        sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
        sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EffectiveTo)
        sSQL += ", " & .Active
        sSQL += " ) "

      End With
    Catch ex As Exception
      ' If building the statement fails, it returns a call to LogCriticalError carrying the method
      ' name. The caller's ExecSQL then still receives a complete statement instead of an empty or
      ' half-built one.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Overwrites every column except ID with the object's current values, and matches the row by ID
  ''' only.
  ''' </summary>
  Public Shared Function GetSQL_Update_WMS_MinSalesOrder(typWMS_MinSalesOrder As cls_WMS_MinSalesOrder,
                                                      typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typWMS_MinSalesOrder
        sSQL = " UPDATE [WMS_MinSalesOrder] "
        sSQL += " SET "
        sSQL += "  [CustomerGroupID] = " & .CustomerGroupID
        sSQL += ", [CustomerID] = " & .CustomerID
        sSQL += ", [ProductGroupID] = " & .ProductGroupID
        sSQL += ", [ProductID] = " & .ProductID
        sSQL += ", [Quantity] = " & .Quantity
        sSQL += ", [Multiple] = " & .Multiple
        sSQL += ", [Value] = " & .Value
        sSQL += ", [Weight] = " & .Weight
        sSQL += ", [EffectiveFrom] = " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
        sSQL += ", [EffectiveTo] = " & typConnection.dbcConnector.Date2SQL(.EffectiveTo)
        sSQL += ", [Active] = " & .Active
        sSQL += " WHERE "
        sSQL += " [ID] "
        sSQL += " = "
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Deletes by ID alone. Neighbouring periods are not adjusted here, unlike in insert and update.
  ''' </summary>
  Public Shared Function GetSQL_Delete_WMS_MinSalesOrder(typWMS_MinSalesOrder As cls_WMS_MinSalesOrder,
                                                      typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [WMS_MinSalesOrder] "
      sSQL += " WHERE "
      sSQL += " [ID] = " & typWMS_MinSalesOrder.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and a
  ''' WHERE (or similar) keyword. An empty condition selects the whole table.
  ''' </summary>
  Public Shared Function GetSQL_WMS_MinSalesOrder(typConnection As IConnectionVars,
                                               Optional sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL += "  [ID] "
      sSQL += ", [CustomerGroupID] "
      sSQL += ", [CustomerID] "
      sSQL += ", [ProductGroupID] "
      sSQL += ", [ProductID] "
      sSQL += ", [Quantity] "
      sSQL += ", [Multiple] "
      sSQL += ", [Value] "
      sSQL += ", [Weight] "
      sSQL += ", [EffectiveFrom] "
      sSQL += ", [EffectiveTo] "
      sSQL += ", [Active] "
      sSQL += " FROM [WMS_MinSalesOrder] "
      sSQL += sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Selects the active rules whose period contains the order date and that apply to everyone, to
  ''' the customer's group, or to the customer. Product group and product codes are joined in for
  ''' the messages.
  ''' </summary>
  Public Shared Function GetSQL_MinSalesOrder_Effective(lCustomerID As Long, lCustomerGroupID As Long, dteOrderDate As Date,
                                                        typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL += " SELECT "
      sSQL += "  MSO.ProductGroupID "
      sSQL += ", MSO.ProductID "
      sSQL += ", MSO.CustomerGroupID "
      sSQL += ", MSO.CustomerID "
      ' ProductGroupCode and ProductCode come from the joined Param and Product tables. Both are
      ' NULL when the rule's ID has no match, which ValidateMinSalesOrder tests with IsDBNull.
      sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PPG", "PPG_ML", "ProductGroupCode")
      sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PR", "PR_ML", "ProductCode")
      sSQL += ", MSO.Quantity "
      sSQL += ", MSO.Multiple "
      sSQL += ", MSO.Value "
      sSQL += ", MSO.Weight "
      sSQL += " FROM WMS_MinSalesOrder AS MSO "
      sSQL += " LEFT JOIN Param AS PPG ON PPG.ID = MSO.ProductGroupID "
      sSQL += " LEFT JOIN Param_ML AS PPG_ML ON PPG_ML.ParamID = PPG.ID "
      sSQL += " LEFT JOIN Product AS PR ON PR.ID = MSO.ProductID "
      sSQL += " LEFT JOIN Product_ML AS PR_ML ON PR_ML.ProductID = PR.ID "
      ' Both bounds are inclusive, so an order dated exactly at a period's EffectiveFrom or
      ' EffectiveTo is matched by that period.
      sSQL += " WHERE MSO.EffectiveFrom <= " & typConnection.dbcConnector.Date2SQL(dteOrderDate)
      sSQL += " AND   MSO.EffectiveTo >= " & typConnection.dbcConnector.Date2SQL(dteOrderDate)
      sSQL += " AND   MSO.Active = " & YesNoType.Yes
      ' A rule with CustomerID and CustomerGroupID both zero applies to every customer.
      sSQL += " AND ( (MSO.CustomerID = 0 AND MSO.CustomerGroupID = 0) "
      sSQL += "      OR MSO.CustomerGroupID = " & lCustomerGroupID
      sSQL += "      OR MSO.CustomerID = " & lCustomerID
      sSQL += "     ) "
      ' Rules for the same product and product group come out next to each other. Within such a
      ' run, descending customer and group IDs put a customer-specific rule first, then a group
      ' rule, and the general rule (both zero) last. ValidateMinSalesOrder checks only the first
      ' row of each run, so the most specific rule wins.
      sSQL += " ORDER BY "
      sSQL += "  MSO.ProductID "
      sSQL += ", MSO.ProductGroupID "
      sSQL += ", MSO.CustomerID DESC "
      sSQL += ", MSO.CustomerGroupID DESC "
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

#End Region
#Region "Get"

  ''' <summary>
  ''' Finds the neighbouring active period for the same four keys. bPrevious picks the greatest
  ''' EffectiveFrom strictly before the given one; otherwise it picks the smallest strictly after.
  ''' Because the comparisons are strict, the record itself and any record with the same start date
  ''' are never returned. If no neighbour exists, the subquery yields NULL, no row matches, and an
  ''' unfilled object comes back.
  ''' </summary>
  Public Shared Function GetWMS_MinSalesOrder(typWMS_MinSalesOrder As cls_WMS_MinSalesOrder, bPrevious As Boolean, typConnection As IConnectionVars) As cls_WMS_MinSalesOrder
    Dim typSelectedWMS_MinSalesOrder As New cls_WMS_MinSalesOrder
    Try
      Dim sSQL As String = ""
      With typWMS_MinSalesOrder
        sSQL += " WHERE CustomerGroupID = " & .CustomerGroupID
        sSQL += " AND   CustomerID = " & .CustomerID
        sSQL += " AND   ProductGroupID = " & .ProductGroupID
        sSQL += " AND   ProductID = " & .ProductID
        sSQL += " AND   Active = " & YesNoType.Yes
        sSQL += " AND   EffectiveFrom = "
        If bPrevious Then
          sSQL += " ( SELECT Max(EffectiveFrom) "
        Else
          sSQL += " ( SELECT Min(EffectiveFrom) "
        End If
        sSQL += "   FROM WMS_MinSalesOrder "
        sSQL += "   WHERE CustomerGroupID = " & .CustomerGroupID
        sSQL += "   AND   CustomerID = " & .CustomerID
        sSQL += "   AND   ProductGroupID = " & .ProductGroupID
        sSQL += "   AND   ProductID = " & .ProductID
        sSQL += "   AND   Active = " & YesNoType.Yes
        If bPrevious Then
          sSQL += " AND   EffectiveFrom < " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
        Else
          sSQL += " AND   EffectiveFrom > " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
        End If
        sSQL += " ) "
      End With
      ' If several active rows share the chosen EffectiveFrom, Populate_WMS_MinSalesOrder takes
      ' only the first row returned.
      typSelectedWMS_MinSalesOrder = GetWMS_MinSalesOrder(sSQL, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typSelectedWMS_MinSalesOrder
  End Function

  ''' <summary>
  ''' Looks up a single record by primary key. An unknown ID gives an unfilled object, whose ID
  ''' callers test against zero.
  ''' </summary>
  Public Shared Function GetWMS_MinSalesOrder(lWMS_MinSalesOrderID As Long, typConnection As IConnectionVars) As cls_WMS_MinSalesOrder
    Dim typWMS_MinSalesOrder As New cls_WMS_MinSalesOrder
    Try
      typWMS_MinSalesOrder = GetWMS_MinSalesOrder(" WHERE [ID] = " & lWMS_MinSalesOrderID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typWMS_MinSalesOrder
  End Function

  ''' <summary>
  ''' Runs the base SELECT with the given clause and maps only the first row of the result.
  ''' </summary>
  Public Shared Function GetWMS_MinSalesOrder(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_MinSalesOrder
    Dim typWMS_MinSalesOrders As New cls_WMS_MinSalesOrder
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_WMS_MinSalesOrder(typConnection, sSearchClause)
      typWMS_MinSalesOrders = Populate_WMS_MinSalesOrder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typWMS_MinSalesOrders
  End Function

#End Region
#Region "Exist"
  ''' <summary>
  ''' Duplicate check. It returns True when another row has the same four keys and the same
  ''' EffectiveFrom, whether that row is active or not. When the object already has an ID, that row
  ''' is excluded, so an edited record does not match itself. Query errors and exceptions return
  ''' False.
  ''' </summary>
  Public Shared Function IsExists(typMinSalesOrder As cls_WMS_MinSalesOrder, typConnection As IConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""
      Dim sSearchClause As String = ""
      With typMinSalesOrder
        sSearchClause += " WHERE CustomerGroupID = " & .CustomerGroupID
        sSearchClause += " AND   CustomerID = " & .CustomerID
        sSearchClause += " AND   ProductGroupID = " & .ProductGroupID
        sSearchClause += " AND   ProductID = " & .ProductID
        sSearchClause += " AND   EffectiveFrom = " & typConnection.dbcConnector.Date2SQL(.EffectiveFrom)
        If .ID > 0 Then
          sSearchClause += " AND   ID <> " & .ID
        End If
      End With
      sSQL = GetSQL_WMS_MinSalesOrder(typConnection, sSearchClause)
      Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
          Return False
        Case TrueFalseErrorType.False
          Return True
        Case TrueFalseErrorType.True
          Return False
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return False
  End Function
#End Region

#Region "iGetDetails"

  ''' <summary>
  ''' Lookup used by AdvancedTextBox. Code and Description are selected as empty text. An ID search
  ''' matches on the key. A code or description search wraps the query and filters on those columns.
  ''' The results are written back through the ByRef parameters.
  ''' </summary>
  Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
  ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
  ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
    Try
      Dim sSQL As String = ""

      If Not (eSearch = eSearchField.eID) Then
        ' TOP 2 is enough to tell a unique match from an ambiguous one without reading every row.
        sSQL += " SELECT TOP 2 * FROM ("
      End If
      sSQL += " SELECT "
      sSQL += "  [WMS_MinSalesOrder].[ID] "
      sSQL += ", '' AS Code "
      sSQL += ", '' AS Description "
      sSQL += " FROM [WMS_MinSalesOrder] "
      If eSearch = eSearchField.eID Then
        sSQL += " WHERE [WMS_MinSalesOrder].[ID] = " & lID
      Else
        sSQL += " ) As [WMS_MinSalesOrder] "
        sSQL += " WHERE "
        Select Case eSearch
          Case eSearchField.eCode
            sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
          Case eSearchField.eDescription
            sSQL += " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
        End Select
      End If
      Dim dstTmp As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstTmp)
        Case TrueFalseErrorType.Error
          chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
          Return False
        Case TrueFalseErrorType.True
          Return False
        Case TrueFalseErrorType.False
          ' More than one match counts as failure, and the ByRef values are left unchanged.
          If dstTmp.Tables(0).Rows.Count > 1 Then Return False
          sCode = dstTmp.Tables(0).Rows(0).Item("Code")
          sDescription = dstTmp.Tables(0).Rows(0).Item("Description")
          lID = dstTmp.Tables(0).Rows(0).Item("ID")
          Return True
      End Select
    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return False
  End Function

#End Region


  ''' <summary>
  ''' Returns True if the order may proceed under the minimum sales order rules. The first pass
  ''' totals quantity, value (LineExtension) and weight per product, per product group and for the
  ''' whole order. The second pass walks the effective rules and checks each applicable total
  ''' against the rule. An error or a refused breach returns False.
  ''' </summary>
  Public Shared Function ValidateMinSalesOrder(typSalesOrder As cls_SalesOrder, bWarningOnly As Boolean, typConnection As IConnectionVars, Optional bMessage As Boolean = True) As Boolean
    Try
      Dim lProductID As Long
      Dim lPrevProductGroupID As Long = -1
      Dim lProductGroupID As Long
      Dim lPrevProductID As Long = -1
      Dim dWgtOrdered As Decimal
      Dim dTotalQuantity As Decimal = 0.0#
      Dim dTotalValue As Decimal = 0.0#
      Dim dTotalWeight As Decimal = 0.0#
      Dim lMinSOType As Integer
      Dim typMinSalesOrder As clsMinSales_Amounts
      Dim typDebtor As cls_Debtor
      Dim typMinSOMsg As New clsMinSales_Message
      Dim sMsg1 As String
      Dim sMsg2 As String
      Dim iRow As Integer
      Dim sKey As String = ""
      ' Both tables are keyed by IDs turned into strings through sKey. The lookups later in the
      ' method convert their IDs the same way, so the keys match.
      Dim tblProduct As New Hashtable
      Dim tblProductGroup As New Hashtable
      Dim dstMinSO As DataSet
      Dim sMinSOSQL As String = ""
      With typSalesOrder
        For iRow = 0 To .SalesOrderLines.Count() - 1
          Dim typSOLine As cls_SalesOrderLine = .SalesOrderLines(iRow)
          ' Line weight is the weight of the line's alternative unit of measure times the quantity
          ' ordered. For example, 5 units of 2.5 give 12.5.
          dWgtOrdered = clsProdAltUOM.GetProdAltUOM(typSOLine.ProductUOMID, typConnection).Weight * typSOLine.QtyOrdered
          sKey = typSOLine.ProductID
          ' The Hashtable indexer returns Nothing for a missing key, which marks the first line
          ' seen for this product.
          typMinSalesOrder = tblProduct(sKey)
          If typMinSalesOrder Is Nothing Then
            typMinSalesOrder = New clsMinSales_Amounts
            ' The product group is looked up only for the first line of each product. Later lines
            ' reuse the value stored in the cached entry.
            typMinSalesOrder.ProductGroupID = clsProduct.GetProduct(typConnection, typSOLine.ProductID, False, True).ProductGroupID
            typMinSalesOrder.Quantity = typSOLine.QtyOrdered
            typMinSalesOrder.Value = typSOLine.LineExtension
            typMinSalesOrder.Weight = dWgtOrdered
          Else
            typMinSalesOrder.Quantity += typSOLine.QtyOrdered
            typMinSalesOrder.Value += typSOLine.LineExtension
            typMinSalesOrder.Weight += dWgtOrdered
          End If
          lProductGroupID = typMinSalesOrder.ProductGroupID
          tblProduct.Item(sKey) = typMinSalesOrder
          ' The same line is added a second time under its product group, so several products in
          ' one group share a single total.
          sKey = lProductGroupID
          typMinSalesOrder = tblProductGroup(sKey)
          If typMinSalesOrder Is Nothing Then
            typMinSalesOrder = New clsMinSales_Amounts
            typMinSalesOrder.ProductGroupID = lProductGroupID
            typMinSalesOrder.Quantity = typSOLine.QtyOrdered
            typMinSalesOrder.Value = typSOLine.LineExtension
            typMinSalesOrder.Weight = dWgtOrdered
          Else
            typMinSalesOrder.Quantity += typSOLine.QtyOrdered
            typMinSalesOrder.Value += typSOLine.LineExtension
            typMinSalesOrder.Weight += dWgtOrdered
          End If
          tblProductGroup.Item(sKey) = typMinSalesOrder
          dTotalQuantity += typSOLine.QtyOrdered
          dTotalValue += typSOLine.LineExtension
          dTotalWeight += dWgtOrdered
        Next
        ' bWarningOnly forces warnings. Otherwise the order's operational status parameter
        ' decides. NumField1 equal to YesNoType.Yes makes a breach a warning the user can
        ' override; any other value blocks.
        If bWarningOnly Then
          typMinSOMsg.Warning = True
        Else
          lMinSOType = typConnection.prmParameters.GetParamClass("SALES_ORDER_PHYSICAL_STATUS", .OperationalStatusID).NumField1
          typMinSOMsg.Warning = (lMinSOType = YesNoType.Yes)
        End If
        typMinSOMsg.ShowMessage = bMessage
        ' The debtor's ID and CustomGroupID decide which customer-specific and group rules the
        ' query returns.
        typDebtor = clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
        sMinSOSQL = GetSQL_MinSalesOrder_Effective(typDebtor.ID, typDebtor.CustomGroupID, .OrderDate, typConnection)
      End With
      dstMinSO = typConnection.dbcConnector.GetDataSet(sMinSOSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstMinSO)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
          Return False
        Case TrueFalseErrorType.True
          ' No effective rules means there is nothing to enforce, so the order passes.
          Return True
        Case TrueFalseErrorType.False
      End Select
      For iRow = 0 To dstMinSO.Tables(0).Rows.Count - 1
        With dstMinSO.Tables(0).Rows(iRow)
          Dim lTmpCustomerGroupID As Long = .Item("CustomerGroupID")
          Dim lTmpCustomerID As Long = .Item("CustomerID")
          lProductGroupID = .Item("ProductGroupID")
          lProductID = .Item("ProductID")
          ' Code is cleared for every row so a previous rule's code cannot leak into this message.
          ' The product group code is preferred over the product code.
          typMinSOMsg.Code = ""
          If Not IsDBNull(.Item("ProductGroupCode")) Then
            typMinSOMsg.Code = .Item("ProductGroupCode")
          ElseIf Not IsDBNull(.Item("ProductCode")) Then
            typMinSOMsg.Code = .Item("ProductCode")
          End If
          typMinSOMsg.Quantity = .Item("Quantity")
          typMinSOMsg.Multiple = .Item("Multiple")
          typMinSOMsg.Value = .Item("Value")
          typMinSOMsg.Weight = .Item("Weight")
        End With

        ' Only the first row of each product and product group pair is checked. Because of the
        ' query's ordering, that row is the most specific rule. For example, if a customer rule
        ' and a general rule both exist for product 7, only the customer rule is applied.
        If (lProductGroupID <> lPrevProductGroupID) Or (lProductID <> lPrevProductID) Then
          ' A rule with a product group is checked against the group total. A rule with only a
          ' product is checked against that product's total. A rule with neither is checked
          ' against the whole order.
          If lProductGroupID > 0 Then
            sKey = lProductGroupID
            typMinSalesOrder = tblProductGroup(sKey)
            sMsg1 = "clsMinSalesOrder_1"
            sMsg2 = "clsMinSalesOrder_2"
          ElseIf lProductID > 0 Then
            sKey = lProductID
            typMinSalesOrder = tblProduct(sKey)
            sMsg1 = "clsMinSalesOrder_3"
            sMsg2 = "clsMinSalesOrder_4"
          Else
            typMinSalesOrder = New clsMinSales_Amounts
            typMinSalesOrder.Quantity = dTotalQuantity
            typMinSalesOrder.Value = dTotalValue
            typMinSalesOrder.Weight = dTotalWeight
            sMsg1 = "clsMinSalesOrder_5"
            sMsg2 = "clsMinSalesOrder_6"
          End If
          ' Nothing here means the order contains no line for the rule's product or group, so that
          ' rule is skipped.
          If typMinSalesOrder IsNot Nothing Then
            With typMinSOMsg
              ' A breach means any minimum is larger than the amount ordered. A minimum of zero
              ' therefore never triggers on non-negative totals.
              If (.Quantity > typMinSalesOrder.Quantity) Or (.Value > typMinSalesOrder.Value) Or (.Weight > typMinSalesOrder.Weight) Then
                .Message = sMsg1
                ' Processing stops at the first breach the user refuses or that is blocking, and
                ' the order fails.
                If Not clsMinSalesOrder.MinSalesOrderContinue(typMinSOMsg, False, typConnection) Then Return False
              End If
              If (.Multiple > 0) Then
                ' The quantity must be an exact multiple of Multiple. For example, with Multiple
                ' 6, an ordered total of 12 passes, but 11 leaves remainder 5 and raises the
                ' second message. A Multiple of zero skips this check.
                If (typMinSalesOrder.Quantity Mod .Multiple <> 0) Then
                  .Message = sMsg2
                  If Not clsMinSalesOrder.MinSalesOrderContinue(typMinSOMsg, True, typConnection) Then Return False
                End If
              End If
            End With
          End If
        End If
        ' Remembers the pair just seen, so further rows of the same run are skipped.
        lPrevProductGroupID = lProductGroupID
        lPrevProductID = lProductID
      Next

      Return True
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    ' Reached only after a caught exception, so an unexpected error fails the validation.
    Return False
  End Function

  ''' <summary>
  ''' Decides whether to continue after a breach. When a message is shown as a warning, it asks
  ''' Yes/No and returns True only on Yes. When shown as a blocking error, it displays the message
  ''' and returns False. When no message is shown, it returns True for a warning and False
  ''' otherwise.
  ''' </summary>
  Public Shared Function MinSalesOrderContinue(typMessage As clsMinSales_Message, bMultiple As Boolean, typConnection As IConnectionVars) As Boolean
    MinSalesOrderContinue = False
    Try
      With typMessage
        If .ShowMessage Then
          If .Warning Then
            Dim bolAns As MsgBoxResult
            ' The message key gets a "_Cont" suffix for the question variant. This changes the
            ' shared message object, but ValidateMinSalesOrder sets Message again before every
            ' call, so suffixes do not pile up.
            .Message += "_Cont"
            If bMultiple Then
              ' A multiple breach passes the multiple and the code as message arguments. A minimum
              ' breach passes the three minimums and the code.
              bolAns = typConnection.chlHandler.MLMsg_Handler(.Message, MsgBoxStyle.Question + MsgBoxStyle.YesNo, .Multiple, .Code)
            Else
              bolAns = typConnection.chlHandler.MLMsg_Handler(.Message, MsgBoxStyle.Question + MsgBoxStyle.YesNo, .Quantity, .Value, .Weight, .Code)
            End If
            If bolAns = MsgBoxResult.Yes Then MinSalesOrderContinue = True
          Else
            If bMultiple Then
              typConnection.chlHandler.MLMsg_Handler(.Message, vbExclamation, .Multiple, .Code)
            Else
              typConnection.chlHandler.MLMsg_Handler(.Message, vbExclamation, .Quantity, .Value, .Weight, .Code)
            End If
          End If
        Else
          ' Warning Only
          If .Warning Then
            MinSalesOrderContinue = True
          End If
        End If
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return MinSalesOrderContinue
  End Function

End Class
