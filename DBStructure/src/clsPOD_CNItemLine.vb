Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPOD_CNItemLine

#Region "Populate Class from Dataset"

  Public Shared Function Populate_TMS_POD_CNItemLineList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_POD_CNItemLine)
    Dim lstTMS_POD_CNItemLine As New List(Of cls_TMS_POD_CNItemLine)

    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.True
          'If no rows then no interfaceimport is optional
        Case TrueFalseErrorType.False

          For Each drwRow As DataRow In dtsDataset.Tables(0).Rows

            Dim typTMS_POD_CNItemLine As New cls_TMS_POD_CNItemLine

            'Grab the table columns that correspond to the database columns.
            typTMS_POD_CNItemLine.ID = drwRow.Item("ID")
            typTMS_POD_CNItemLine.PODID = drwRow.Item("PODID")
            typTMS_POD_CNItemLine.ConsignmentID = drwRow.Item("ConsignmentID")
            typTMS_POD_CNItemLine.CNItemLineID = drwRow.Item("CNItemLineID")
            typTMS_POD_CNItemLine.ManifestLineID = drwRow.Item("ManifestLineID")

            'Add the item line to the list.
            lstTMS_POD_CNItemLine.Add(typTMS_POD_CNItemLine)

            drwRow = Nothing

          Next

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    Return lstTMS_POD_CNItemLine
  End Function

  Public Shared Function UpdateTMS_POD_CNItemLine(ByVal typTMS_POD_CNItemLine As cls_TMS_POD_CNItemLine, ByVal typConnection As IConnectionVars) As Boolean
    'Purpose : This function will update the table
    'Pre     : None.
    'Post    : An existing record is updated.
    'Return  : If fails function will return False otherwise
    '          it returns True.

    UpdateTMS_POD_CNItemLine = False

    Try
      'Start the transaction.
      typConnection.dbcConnector.BeginTransaction()

      Dim strSQL As String = GetSQL_Update_TMS_POD_CNItemLine(typTMS_POD_CNItemLine, typConnection)

      'Execute the SQL
      UpdateTMS_POD_CNItemLine = typConnection.dbcConnector.ExecTransaction(strSQL)

      'Commit the transaction if everything is OK
      If UpdateTMS_POD_CNItemLine = True Then
        'Commit the transaction
        UpdateTMS_POD_CNItemLine = typConnection.dbcConnector.CommitTransaction()
      End If

      If UpdateTMS_POD_CNItemLine = False Then
        'If the update was unsuccessful then rollback transaction
        typConnection.dbcConnector.RollbackTransaction()

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If


    Catch excError As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Function

  Public Shared Function InsertTMS_POD_CNItemLine(ByVal typTMS_POD_CNItemLine As cls_TMS_POD_CNItemLine, ByVal typConnection As IConnectionVars) As Boolean
    'Purpose : This function will Insert a record to table
    'Pre     : None.
    'Post    : A new record is inserted.
    'Return  : If fails function will return False otherwise
    '          it returns True.
    InsertTMS_POD_CNItemLine = False
    Try
      'Get the current SQL.
      Dim strSQL As String = GetSQL_Insert_TMS_POD_CNItemLine(typTMS_POD_CNItemLine, typConnection)

      'Execute the SQL
      InsertTMS_POD_CNItemLine = typConnection.dbcConnector.ExecSQL(strSQL)

      If InsertTMS_POD_CNItemLine = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

  End Function

  Public Shared Function GetSQL_Insert_TMS_POD_CNItemLine(ByVal typTMS_POD_CNItemLine As cls_TMS_POD_CNItemLine, ByVal typConnection As IConnectionVars) As String
    'Purpose : This function generates a Insert SQL statement for the table.
    'Pre     : None.
    'Post    :
    'Return  : The SQL as a string.

    Dim strSQL As String = ""

    Try
      With typTMS_POD_CNItemLine
        strSQL = " INSERT INTO [TMS_POD_CNItemLine] "

        strSQL += " ( "

        'Columns

        strSQL += "  [PODID] "

        strSQL += ", [ConsignmentID] "

        strSQL += ", [CNItemLineID] "

        strSQL += ", [ManifestLineID] "

        strSQL += " ) "

        'Values
        strSQL += " VALUES "

        strSQL += " ( "

        strSQL += "  " & .PODID

        strSQL += ", " & .ConsignmentID

        strSQL += ", " & .CNItemLineID

        strSQL += ", " & .ManifestLineID

        strSQL += " ) "

      End With

    Catch excError As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    Return strSQL

  End Function

  Public Shared Function GetSQL_Update_TMS_POD_CNItemLine(ByVal typTMS_POD_CNItemLine As cls_TMS_POD_CNItemLine, ByVal typConnection As IConnectionVars) As String
    'Purpose : This function generates a Update SQL statement for the table.
    'Pre     : None.
    'Post    :
    'Return  : The SQL as a string.

    Dim strSQL As String = ""

    Try
      With typTMS_POD_CNItemLine
        strSQL = " UPDATE [TMS_POD_CNItemLine] "
        strSQL += " SET "

        'Columns

        strSQL += " [PODID] = " & .PODID

        strSQL += ", [ConsignmentID] = " & .ConsignmentID

        strSQL += ", [CNItemLineID] = " & .CNItemLineID

        strSQL += ", [ManifestLineID] = " & .ManifestLineID


        'Where Clause
        strSQL += " WHERE "

        'Primary key criteria
        strSQL += " [ID] = " & .ID
      End With

    Catch excError As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    Return strSQL

  End Function

  Public Shared Function GetSQL_Delete_TMS_POD_CNItemLine(ByVal typTMS_POD_CNItemLine As cls_TMS_POD_CNItemLine, ByVal typConnection As IConnectionVars) As String
    'Purpose : This function generates a Delete SQL statement for the table.
    'Pre     : None.
    'Post    : The delete SQL statement will be returned.
    'Return  : The SQL as a string.

    Dim strSQL As String

    Try
      strSQL = " DELETE [TMS_POD_CNItemLine] "
      strSQL += " WHERE "

      'Primary key criteria
      strSQL += " [ID] = " & typTMS_POD_CNItemLine.ID


    Catch excError As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    Return strSQL

  End Function

  Public Shared Function GetSQL_TMS_POD_CNItemLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
    'Purpose : This function generates a Select SQL statement for the table.
    'Pre     :
    'Post    :
    'Return  : The SQL as a string.
    Dim strSQL As String

    Try
      strSQL = " SELECT "

      strSQL += "  [ID] "
      strSQL += ", [PODID] "
      strSQL += ", [ConsignmentID] "
      strSQL += ", [CNItemLineID] "
      strSQL += ", [ManifestLineID] "

      strSQL += " FROM [TMS_POD_CNItemLine] "

      strSQL += sCondition

    Catch excError As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    Return strSQL

  End Function
#End Region

  Public Shared Function GetTMS_POD_CNItemLine(ByVal lTMS_POD_CNItemLineID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_POD_CNItemLine
    GetTMS_POD_CNItemLine = New cls_TMS_POD_CNItemLine
    Try
      GetTMS_POD_CNItemLine = GetTMS_POD_CNItemLine(" WHERE [ID] = " & lTMS_POD_CNItemLineID, typConnection)

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Function

  Public Shared Function GetTMS_POD_CNItemLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_POD_CNItemLine
    'Purpose : This function gets an item line from the database
    'Pre     : The search clause for the item line
    'Post    : If successfull the first matching item line will be returned
    'Return  : The item line object

    Try
      Dim strSQL As String = GetSQL_TMS_POD_CNItemLine(typConnection, sSearchClause)
      Dim lstTMS_POD_CNItemLines As List(Of cls_TMS_POD_CNItemLine) = Populate_TMS_POD_CNItemLineList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

      If lstTMS_POD_CNItemLines.Count > 0 Then
        Return lstTMS_POD_CNItemLines.Item(0)
      Else
        Return New cls_TMS_POD_CNItemLine
      End If
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Function

  Public Shared Function GetTMS_POD_CNItemLineList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_POD_CNItemLine)
    'Purpose : This function populates the list of item lines that match
    '          the search clause passed to it
    'Pre     : None.
    'Post    : If successfull, the list is populated.
    'Return  : The list of item lines.

    GetTMS_POD_CNItemLineList = New List(Of cls_TMS_POD_CNItemLine)

    Try
      Dim strSQL As String = GetSQL_TMS_POD_CNItemLine(typConnection, sSearchClause)

      'Populate the the collection
      GetTMS_POD_CNItemLineList = Populate_TMS_POD_CNItemLineList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Function

End Class
