' Maps rows of the MFG_ProductionLineCycleLines table to cls_MFG_ProductionLineCycleLine objects,
' and builds and runs the SQL that reads and writes them. Reads pass through
' GetSQL_MFG_ProductionLineCycleLines, the connector's GetDataSet and
' Populate_MFG_ProductionLineCycleLinesList. Writes build an INSERT or UPDATE string and run it
' inside a transaction on the connector carried by the IConnectionVars argument. Every method is
' Shared and keeps no state of its own. Errors go to the connection's chlHandler rather than being
' thrown, so callers get an empty list, a blank object, False or a logging statement instead of an
' exception.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
''' <summary>
''' Stateless helper class; the connector and error handler always arrive through the typConnection
''' parameter, so calls share that connection's open transaction and stored error.
''' </summary>
Public Class clsMFG_ProductionLineCycleLine

#Region " Populate MFG_ProductionLineCycleLines "
  ''' <summary>
  ''' Populate list of MFG_ProductionLineCycleLines
  ''' </summary>
  ''' <param name="dtsDataset"></param>
  ''' <param name="typConnection"></param>
  ''' <param name="iRow"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function Populate_MFG_ProductionLineCycleLinesList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCycleLine)
    ' Created before the Try, so the caller gets an empty list when the dataset is empty, reports
    ' an error, or a row fails to convert.
    Dim lstMFG_ProductionLineCycleLines As New List(Of cls_MFG_ProductionLineCycleLine)
    Try
      ' DatasetIsEmpty answers with a three-way value: False means there are rows to read, Error
      ' means the connector failed, and True (empty) falls through, leaving the list empty.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.False
          ' Only the first table of the dataset is read, so the SELECT must return these columns
          ' in a single result set.
          For Each drwMFG_ProductionLineCycleLine As DataRow In dtsDataset.Tables(0).Rows
            Dim typProductionLineCycleLine As New cls_MFG_ProductionLineCycleLine
            With typProductionLineCycleLine
              .ID = drwMFG_ProductionLineCycleLine.Item("ID")
              .ProductLineCycleID = drwMFG_ProductionLineCycleLine.Item("ProductLineCycleID")
              .ProductionLineID = drwMFG_ProductionLineCycleLine.Item("ProductionLineID")
              .ProductGroupID = drwMFG_ProductionLineCycleLine.Item("ProductGroupID")
              ' Qty is the only column checked for DBNull; a null Qty leaves the property at
              ' whatever value a new object starts with. A null in any other column makes the
              ' assignment fail and lands in the Catch.
              If Not IsDBNull(drwMFG_ProductionLineCycleLine.Item("Qty")) Then
                .Qty = drwMFG_ProductionLineCycleLine.Item("Qty")
              End If
              .Position = drwMFG_ProductionLineCycleLine.Item("Position")
            End With
            ' Rows added before a failing row stay in the list, so a conversion error can return a
            ' partial list.
            lstMFG_ProductionLineCycleLines.Add(typProductionLineCycleLine)
          Next

        Case TrueFalseErrorType.Error
          ' No exception is thrown in this branch, so the connector's stored exception is passed
          ' to the handler instead.
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select
    Catch exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return lstMFG_ProductionLineCycleLines
  End Function
  ''' <summary>
  ''' Populate MFG_ProductionLineCycleLine from view
  ''' </summary>
  ''' <param name="drvLine"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function Populate_MFG_ProductionLineCycleLine(ByVal drvLine As DataRowView, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineCycleLine

    Dim typProductLineCycleLine As New cls_MFG_ProductionLineCycleLine
    Try
      ' A missing row view is reported through the connector's last stored error, and the blank
      ' object created above is returned.
      If drvLine Is Nothing Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      Else
        With drvLine
          ' Columns are read the same way as in the list version, including the DBNull guard on
          ' Qty only, so the two must be changed together.
          typProductLineCycleLine.ID = .Item("ID")
          typProductLineCycleLine.ProductLineCycleID = .Item("ProductLineCycleID")
          typProductLineCycleLine.ProductionLineID = .Item("ProductionLineID")
          typProductLineCycleLine.ProductGroupID = .Item("ProductGroupID")
          If Not IsDBNull(.Item("Qty")) Then
            typProductLineCycleLine.Qty = .Item("Qty")
          End If
          typProductLineCycleLine.Position = .Item("Position")
        End With
      End If
    Catch exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return typProductLineCycleLine
  End Function
#End Region

#Region " Update MFG_ProductionLineCycleLines "
  ''' <summary>
  ''' Update an existing MFG_ProductionLineCycleLines record
  ''' </summary>
  ''' <param name="typMFG_ProductionLineCycleLines"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function UpdateMFG_ProductionLineCycleLines(ByVal typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, ByVal typConnection As IConnectionVars) As Boolean
    Dim boolSuccess As Boolean = False
    Dim strSQL As String = ""

    Try
      ' The transaction is opened before the SQL is built; if building fails, the Catch rolls it
      ' back.
      typConnection.dbcConnector.BeginTransaction()
      strSQL = GetSQL_Update_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines, typConnection)
      boolSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
      If boolSuccess = True Then
        ' Commit runs only after the statement succeeds, and its own result replaces boolSuccess,
        ' so a failed commit also returns False.
        boolSuccess = typConnection.dbcConnector.CommitTransaction()
      End If
      If boolSuccess = False Then
        ' Reached when either the execute or the commit failed; the transaction is undone and the
        ' connector's stored error is reported.
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch exc As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return boolSuccess
  End Function
#End Region

#Region " Insert MFG_ProductionLineCycleLines "
  ''' <summary>
  ''' Insert a new MFG_ProductionLineCycleLines record
  ''' </summary>
  ''' <param name="typMFG_ProductionLineCycleLines"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function InsertMFG_ProductionLineCycleLines(ByVal typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, ByVal typConnection As IConnectionVars) As Boolean
    Dim boolSuccess As Boolean = False
    Dim strSQL As String = ""

    Try
      ' Same begin, execute, commit and rollback sequence as the update.
      typConnection.dbcConnector.BeginTransaction()
      strSQL = GetSQL_Insert_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLines, typConnection)
      boolSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
      If boolSuccess = True Then
        boolSuccess = typConnection.dbcConnector.CommitTransaction()
      End If
      If boolSuccess = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        ' After the stored error is reported it is cleared here, so it is not reported again by a
        ' later call on the same connector.
        typConnection.dbcConnector.ClearErrorException()
      End If
    Catch exc As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return boolSuccess
  End Function
#End Region

#Region " SQL MFG_ProductionLineCycleLines "
  ''' <summary>
  ''' Provides the SQL to insert a new MFG_ProductionLineCycleLines record
  ''' </summary>
  ''' <param name="typMFG_ProductionLineCycleLines"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQL_Insert_MFG_ProductionLineCycleLines(ByVal typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typMFG_ProductionLineCycleLines
        ' Values are appended without quotes or parameters, so each property must render as a
        ' valid SQL literal. For example, ProductLineCycleID 5, ProductionLineID 2, ProductGroupID
        ' 7, Qty 10 and Position 1 give VALUES ( 5, 2, 7, 10, 1 ).
        strSQL = " INSERT INTO [MFG_ProductionLineCycleLines] "
        strSQL &= " ( "
        strSQL &= "  [ProductLineCycleID] "
        strSQL &= ", [ProductionLineID] "
        strSQL &= ", [ProductGroupID] "
        ' ID is left out of the column list, so the table must generate it.
        strSQL &= ", [Qty] "
        strSQL &= ", [Position] "
        strSQL &= " ) "
        strSQL &= " VALUES "
        strSQL &= " ( "
        strSQL &= "  " & .ProductLineCycleID
        strSQL &= ", " & .ProductionLineID
        strSQL &= ", " & .ProductGroupID
        ' Qty is always written, so a line read with a null Qty is saved back with the property's
        ' current value instead of NULL.
        strSQL &= ", " & .Qty
        strSQL &= ", " & .Position
        strSQL &= " ) "
      End With
    Catch exc As Exception
      ' On failure the caller receives a call to LogCriticalError with this method's name in place
      ' of the INSERT, so ExecTransaction runs that procedure rather than leaving the string
      ' empty.
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Provides the SQL to update an existing MFG_ProductionLineCycleLines record
  ''' </summary>
  ''' <param name="typMFG_ProductionLineCycleLines"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQL_Update_MFG_ProductionLineCycleLines(ByVal typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typMFG_ProductionLineCycleLines
        ' Every column except ID is overwritten from the object, so the object should be fully
        ' populated (for example by GetMFG_ProductionLineCycleLines) before it is passed in.
        strSQL = " UPDATE [MFG_ProductionLineCycleLines] "
        strSQL &= " SET "
        strSQL &= "  [ProductLineCycleID] = " & .ProductLineCycleID
        strSQL &= ", [ProductGroupID] = " & .ProductGroupID
        strSQL &= ", [ProductionLineID] = " & .ProductionLineID
        strSQL &= ", [Qty] = " & .Qty
        strSQL &= ", [Position] = " & .Position
        ' The WHERE clause matches on ID alone; an object whose ID was never set from the database
        ' will not match the row it was meant to update.
        strSQL &= " WHERE "
        strSQL &= " [ID] "
        strSQL &= " = "
        strSQL &= .ID
      End With
    Catch exc As Exception
      ' Same fallback as the insert builder: the logging statement takes the place of the UPDATE.
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Provides the SQL to delete a MFG_ProductionLineCycleLines record
  ''' </summary>
  ''' <param name="typMFG_ProductionLineCycleLines"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQL_Delete_MFG_ProductionLineCycleLines(ByVal typMFG_ProductionLineCycleLines As cls_MFG_ProductionLineCycleLine, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      ' Builds the statement only; nothing in this class runs it, so the caller must execute it,
      ' for example through ExecTransaction.
      strSQL = " DELETE [MFG_ProductionLineCycleLines] "
      strSQL &= " WHERE "
      ' For ID 42 this produces DELETE [MFG_ProductionLineCycleLines] WHERE [ID] = 42.
      strSQL &= " [ID] = " & typMFG_ProductionLineCycleLines.ID
    Catch exc As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Provides the SQL to select all MFG_ProductionLineCycleLines records
  ''' </summary>
  ''' <param name="typConnection"></param>
  ''' <param name="sCondition">Field name and value to limit return results</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetSQL_MFG_ProductionLineCycleLines(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim strSQL As String = ""
    Try
      strSQL = " SELECT "
      strSQL &= "  [ID] "
      strSQL &= ", [ProductLineCycleID] "
      strSQL &= ", [ProductionLineID] "
      strSQL &= ", [ProductGroupID] "
      strSQL &= ", [Qty] "
      strSQL &= ", [Position] "
      ' The trailing space after the table name lets a condition be appended directly.
      strSQL &= " FROM [MFG_ProductionLineCycleLines] "
      ' The condition is added as is, so it must include its own keyword. For example, WHERE
      ' [ProductLineCycleID] = 3 limits the rows, and the empty default returns the whole table.
      strSQL &= sCondition
    Catch exc As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' return an MFG_ProductionLineCycleLines object selected by the clause provided
  ''' </summary>
  ''' <param name="sSearchClause">SQL WHERE clause to hone the query</param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetMFG_ProductionLineCycleLines(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineCycleLine
    Dim lstMFG_ProductionLineCycleLine As New List(Of cls_MFG_ProductionLineCycleLine)
    Try
      ' The search clause goes straight into the SELECT, so it follows the same format as
      ' sCondition above.
      Dim strSQL As String = GetSQL_MFG_ProductionLineCycleLines(typConnection, sSearchClause)
      lstMFG_ProductionLineCycleLine = Populate_MFG_ProductionLineCycleLinesList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
      ' Only the first row is used even if the clause matches several, and row order comes from
      ' the database because no ORDER BY is added. With no match a new blank object is returned
      ' instead of Nothing.
      If lstMFG_ProductionLineCycleLine.Count > 0 Then
        Return lstMFG_ProductionLineCycleLine.Item(0)
      Else
        Return New cls_MFG_ProductionLineCycleLine
      End If
    Catch exc As Exception
      ' After the handler returns, the function ends without a Return, so Visual Basic returns
      ' Nothing from this path.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
  End Function
  ''' <summary>
  ''' return a list of MFG_ProductionLineCycleLines objects selected by the clause provided
  ''' </summary>
  ''' <param name="sSearchClause">SQL WHERE clause to hone the query</param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetMFG_ProductionLineCycleLinesList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_ProductionLineCycleLine)
    Dim lstMFG_ProductionLineCycleLine As New List(Of cls_MFG_ProductionLineCycleLine)
    Try
      Dim strSQL As String = GetSQL_MFG_ProductionLineCycleLines(typConnection, sSearchClause)
      ' Any failure inside Populate_MFG_ProductionLineCycleLinesList is handled there and yields
      ' an empty or partial list; this Catch covers errors from building the SQL or fetching the
      ' dataset.
      lstMFG_ProductionLineCycleLine = Populate_MFG_ProductionLineCycleLinesList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
    Catch exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
    End Try
    Return lstMFG_ProductionLineCycleLine
  End Function
#End Region

End Class
