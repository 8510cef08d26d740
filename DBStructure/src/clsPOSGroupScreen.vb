' Turns rows of the POSGroupScreen table into cls_POSGroupScreen objects and writes those objects
' back as insert, update and delete statements. Callers go through the Get functions, which build
' a SELECT with GetSQL_POSGroupScreen, fetch a DataSet through the connector and pass it to a
' Populate function. Each manipulation function builds its statement with the matching GetSQL
' function and runs it inside its own begin, execute, commit or rollback sequence. Every function
' reports errors through the connection's handler and returns a default value instead of throwing,
' so callers must check the returned Boolean or the object's contents.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsPOSGroupScreen

#Region "POPULATE FUNCTIONS"

  ''' <summary>
  ''' Reads only row iRow of the first table. A True or Error result from DatasetIsEmpty returns the
  ''' blank object unchanged, so a search with no match gives default property values, not Nothing.
  ''' An iRow past the last row, or a column value that can't convert, lands in the Catch and
  ''' returns whatever properties were already set.
  ''' </summary>
  Public Shared Function Populate_POSGroupScreen(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSGroupScreen
    Dim typTrueFalseError As TrueFalseErrorType
    Dim typPOSGroupScreen As New cls_POSGroupScreen

    Try
      typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If typTrueFalseError <> TrueFalseErrorType.Error Then

        ' Only a False result from DatasetIsEmpty reaches the rows; True skips straight to the
        ' return with no error reported.
        If typTrueFalseError = TrueFalseErrorType.False Then

          With dtsDataset.Tables(0).Rows(iRow)
            typPOSGroupScreen.ID = .Item("ID")
            typPOSGroupScreen.POSScreenID = .Item("POSScreenID")
            typPOSGroupScreen.POSGroupID = .Item("POSGroupID")

          End With

        End If

      Else
        ' The Error case reports the connector's stored exception, because no exception was raised
        ' here to pass on.
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return typPOSGroupScreen
  End Function

  ''' <summary>
  ''' Builds one object per row of the first table, in the row order of the DataSet. An empty result
  ''' gives an empty list. A failure partway through the loop keeps the objects already added and
  ''' drops the rest.
  ''' </summary>
  Public Shared Function Populate_POSGroupScreens(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSGroupScreen)
    Dim typTrueFalseError As TrueFalseErrorType
    Dim lstAudit_Trails As New List(Of cls_POSGroupScreen)

    Try
      typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If typTrueFalseError <> TrueFalseErrorType.Error Then

        If typTrueFalseError = TrueFalseErrorType.False Then

          For Each MyRow As DataRow In dtsDataset.Tables(0).Rows
            Dim typPOSGroupScreen As New cls_POSGroupScreen
            typPOSGroupScreen.ID = MyRow.Item("ID")
            typPOSGroupScreen.POSScreenID = MyRow.Item("POSScreenID")
            typPOSGroupScreen.POSGroupID = MyRow.Item("POSGroupID")

            lstAudit_Trails.Add(typPOSGroupScreen)
          Next


        End If

      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return lstAudit_Trails
  End Function

#End Region

#Region "MANIPULATION FUNCTIONS"

  ''' <summary>
  ''' Runs the update in its own transaction and returns True only when both execute and commit
  ''' succeed.
  ''' </summary>
  Public Shared Function UpdatePOSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As IConnectionVars) As Boolean
    Dim blnIsSuccessful As Boolean = False
    Dim strQuery As String

    Try

      'Reset the value
      strQuery = ""
      ' The transaction is opened before the SQL is built, so every exit after this point, the
      ' Catch included, has to roll it back.
      typConnection.dbcConnector.BeginTransaction()

      strQuery = GetSQL_Update_POSGroupScreen(typPOSGroupScreen, typConnection)

      blnIsSuccessful = typConnection.dbcConnector.ExecTransaction(strQuery)
      ' Commit is attempted only after a successful execute, so a failed execute never commits and
      ' falls into the rollback below.
      If blnIsSuccessful = True Then blnIsSuccessful = typConnection.dbcConnector.CommitTransaction()

      If blnIsSuccessful = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return blnIsSuccessful

  End Function

  ''' <summary>
  ''' Follows the same transaction steps as UpdatePOSGroupScreen.
  ''' </summary>
  Public Shared Function InsertPOSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As IConnectionVars) As Boolean
    Dim blnSuccessful As Boolean = False
    Dim strQuery As String

    Try
      'Reset the value
      strQuery = ""
      typConnection.dbcConnector.BeginTransaction()

      strQuery = GetSQL_Insert_POSGroupScreen(typPOSGroupScreen, typConnection)

      blnSuccessful = typConnection.dbcConnector.ExecTransaction(strQuery)
      If blnSuccessful = True Then blnSuccessful = typConnection.dbcConnector.CommitTransaction()

      If blnSuccessful = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        ' The connector's stored error is cleared after it has been reported, so a later call does
        ' not report it again.
        typConnection.dbcConnector.ClearErrorException()

      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return blnSuccessful
  End Function

  ''' <summary>
  ''' Deletes by ID using the same transaction steps. Only typPOSGroupScreen.ID is read.
  ''' </summary>
  Public Shared Function DeletePOSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As IConnectionVars) As Boolean
    Dim blnSuccessful As Boolean = False
    Dim strQuery As String

    Try
      'Reset the value
      strQuery = ""
      typConnection.dbcConnector.BeginTransaction()

      strQuery = GetSQL_Delete_POSGroupScreen(typPOSGroupScreen, typConnection)

      blnSuccessful = typConnection.dbcConnector.ExecTransaction(strQuery)
      If blnSuccessful = True Then blnSuccessful = typConnection.dbcConnector.CommitTransaction()

      If blnSuccessful = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        typConnection.dbcConnector.ClearErrorException()

      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return blnSuccessful
  End Function

#End Region

#Region "SQL STRING FUNCTIONS"

  ''' <summary>
  ''' ID is not written, so the object's ID plays no part in an insert. With POSScreenID 4 and
  ''' POSGroupID 7, the values part reads "(   4, 7 )".
  ''' </summary>
  Public Shared Function GetSQL_Insert_POSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try

      With typPOSGroupScreen
        strSQL = " INSERT INTO [POSGroupScreen] "
        strSQL += " ( "
        strSQL += "  [POSScreenID] "
        strSQL += ", [POSGroupID] "
        strSQL += " ) "
        strSQL += " VALUES "
        strSQL += " ( "
        ' The values are concatenated straight into the text with no quotes, which relies on them
        ' being numeric.
        strSQL += "  " & .POSScreenID
        strSQL += ", " & .POSGroupID
        strSQL += " ) "

      End With


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      strSQL = ""

    End Try

    Return strSQL
  End Function

  ''' <summary>
  ''' Rewrites both foreign keys of the row whose ID matches. For ID 12, POSScreenID 4 and
  ''' POSGroupID 7, the result ends "SET   [POSScreenID] = 4, [POSGroupID] = 7 WHERE  [ID]  = 12".
  ''' </summary>
  Public Shared Function GetSQL_Update_POSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try

      With typPOSGroupScreen
        strSQL = " UPDATE [POSGroupScreen] "
        strSQL += " SET "
        strSQL += "  [POSScreenID] = " & .POSScreenID
        strSQL += ", [POSGroupID] = " & .POSGroupID
        strSQL += " WHERE "
        strSQL += " [ID] "
        strSQL += " = "
        ' &= and += concatenate the same way for strings, so this appends the ID like the lines
        ' above.
        strSQL &= .ID

      End With


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      strSQL = ""

    End Try

    Return strSQL
  End Function

  Public Shared Function GetSQL_Delete_POSGroupScreen(ByVal typPOSGroupScreen As cls_POSGroupScreen, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""

    Try
      ' DELETE is written without FROM. The statement only ever names this one table.
      strSQL = " DELETE [POSGroupScreen] "
      strSQL += " WHERE "
      strSQL += " [ID] = " & typPOSGroupScreen.ID

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      strSQL = ""

    End Try

    Return strSQL
  End Function

  ''' <summary>
  ''' The FROM part ends in a space, so sCondition is appended verbatim and must be a complete
  ''' clause such as " WHERE [POSGroupID] = 3". Leaving it empty selects every row.
  ''' </summary>
  Public Shared Function GetSQL_POSGroupScreen(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim strSQL As String = ""

    Try
      strSQL = " SELECT "
      strSQL += "  [ID] "
      strSQL += ", [POSScreenID] "
      strSQL += ", [POSGroupID] "
      strSQL += " FROM [POSGroupScreen] "
      strSQL += sCondition

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      strSQL = ""

    End Try

    Return strSQL
  End Function

#End Region

#Region "GET FUNCTIONS"

  ''' <summary>
  ''' Delegates to the String overload. An ID of 5 becomes the clause " WHERE [ID] = 5". The Long
  ''' and String parameter types keep the two overloads apart.
  ''' </summary>
  Public Shared Function GetPOSGroupScreen(ByVal lPOSGroupScreenID As Long, ByVal typConnection As IConnectionVars) As cls_POSGroupScreen
    Dim typPOSGroupScreen As New cls_POSGroupScreen
    Try
      typPOSGroupScreen = GetPOSGroupScreen(" WHERE [ID] = " & lPOSGroupScreenID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try
    Return typPOSGroupScreen
  End Function

  Public Shared Function GetPOSGroupScreen(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSGroupScreen
    Dim typPOSGroupScreen As New cls_POSGroupScreen
    Try
      'Reset the value
      Dim strQuery As String = ""

      strQuery = GetSQL_POSGroupScreen(typConnection, sSearchClause)

      ' Row 0 is taken, so when a clause matches several rows only the first row returned is used,
      ' and no match gives a blank object.
      typPOSGroupScreen = Populate_POSGroupScreen(typConnection.dbcConnector.GetDataSet(strQuery), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try
    Return typPOSGroupScreen
  End Function

  ''' <summary>
  ''' Returns every row that matches sSearchClause. On any failure the list returned may be empty or
  ''' partly filled.
  ''' </summary>
  Public Shared Function GetPOSGroupScreens(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSGroupScreen)
    Dim lstAudit_Trails As New List(Of cls_POSGroupScreen)
    Try
      'Reset the value
      Dim strQuery As String = ""

      strQuery = GetSQL_POSGroupScreen(typConnection, sSearchClause)

      ' This assignment replaces the list created above. If GetDataSet or Populate throws, the
      ' earlier empty list is returned.
      lstAudit_Trails = Populate_POSGroupScreens(typConnection.dbcConnector.GetDataSet(strQuery), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try
    Return lstAudit_Trails
  End Function

#End Region

End Class
