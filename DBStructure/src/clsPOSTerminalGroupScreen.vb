' Loads rows of the POSTerminalGroupScreen table, joined to the names of their terminal group and
' screen, into cls_POSTerminalGroupScreen objects, and writes those objects back as insert, update
' and delete statements. Reads go from GetPOSTerminalGroupScreen(s) to
' GetSQL_POSTerminalGroupScreen, which builds the joined SELECT, then through the connector's
' GetDataSet into a Populate function that copies columns by name. Writes go from Insert, Update
' or Delete, which open a transaction on the connector in typConnection, build their statement
' with the matching GetSQL_ function, run it, and then commit or roll back. Each method catches
' its own exceptions and passes them to the connection's handler rather than rethrowing, so
' callers get a default object, an empty list, an empty string or False.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared, so callers never create an instance; the connector and error handler
''' come in through the IConnectionVars argument of each call.
''' </summary>
Public Class clsPOSTerminalGroupScreen

#Region "Populate Functions"

    ''' <summary>
    ''' Fills one object from row iRow of the first table. If the dataset is empty or the connector
    ''' reports an error, the caller gets a new default object. An iRow past the last row throws,
    ''' and the Catch below handles that exception, so the caller still gets the default object. The
    ''' column names read here must match the aliases produced by GetSQL_POSTerminalGroupScreen.
    ''' </summary>
    Public Shared Function Populate_POSTerminalGroupScreen(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSTerminalGroupScreen
        Populate_POSTerminalGroupScreen = New cls_POSTerminalGroupScreen
        Try
            ' DatasetIsEmpty returns one of three states; only FalseValue means there are rows to
            ' read.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.TrueValue
                    'The dataset is empty lets leave the type as nothing
                Case TrueFalseErrorType.FalseValue
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Fields are set one at a time on the return value, so if a conversion
                        ' fails partway (for example CLng on a DBNull), the fields set before it
                        ' stay filled in the object that is returned.
                        Populate_POSTerminalGroupScreen.ID = CLng(.Item("ID"))
                        ' The POSTerminalGroupID column goes into the POSScreenGroupID property,
                        ' and POSScreenGroupName comes from the terminal group's Name through the
                        ' alias in the SELECT.
                        Populate_POSTerminalGroupScreen.POSScreenGroupID = CLng(.Item("POSTerminalGroupID"))
                        Populate_POSTerminalGroupScreen.POSScreenGroupName = CStr(.Item("POSScreenGroupName"))
                        Populate_POSTerminalGroupScreen.POSScreenID = CLng(.Item("POSScreenID"))
                        Populate_POSTerminalGroupScreen.ScreenName = CStr(.Item("POSScreenName"))
                    End With
                Case TrueFalseErrorType.Error
                    ' For the error state, the exception comes from the connector's stored error
                    ' rather than from a thrown exception.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one object per row, in the order the query returns them (by group ID, then screen
    ''' ID). An empty dataset gives an empty list, not Nothing. If a row fails conversion, the loop
    ''' stops and the list keeps the objects added before that row.
    ''' </summary>
    Public Shared Function Populate_POSTerminalGroupScreens(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSTerminalGroupScreen)
        Populate_POSTerminalGroupScreens = New List(Of cls_POSTerminalGroupScreen)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.TrueValue
                    'The dataset is empty lets leave the type as nothing
                Case TrueFalseErrorType.FalseValue
                    With dtsDataset.Tables(0)
                        For Each dtrDataRow As DataRow In .Rows
                            With dtrDataRow
                                Dim pOSTerminalGroupScreen As New cls_POSTerminalGroupScreen
                                pOSTerminalGroupScreen.ID = CLng(.Item("ID"))
                                pOSTerminalGroupScreen.POSScreenGroupID = CLng(.Item("POSTerminalGroupID"))
                                pOSTerminalGroupScreen.POSScreenGroupName = CStr(.Item("POSScreenGroupName"))
                                pOSTerminalGroupScreen.POSScreenID = CLng(.Item("POSScreenID"))
                                pOSTerminalGroupScreen.ScreenName = CStr(.Item("POSScreenName"))
                                Populate_POSTerminalGroupScreens.Add(pOSTerminalGroupScreen)
                            End With
                        Next
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Database Insert, Upate, Delete Functions"

    ''' <summary>
    ''' The transaction is begun before the SQL is built, so every exit path must roll back or
    ''' commit it; both the failure branch and the Catch roll back.
    ''' </summary>
    Public Shared Function UpdatePOSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As IConnectionVars) As Boolean
        UpdatePOSTerminalGroupScreen = False
        Try
            Dim strSQLStatement As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQLStatement = GetSQL_Update_POSTerminalGroupScreen(typPOSTerminalGroupScreen, typConnection)
            ' The execute result becomes the return value, and a successful execute is then
            ' replaced by the commit result, so a failed commit also returns False and leads to
            ' the rollback below.
            UpdatePOSTerminalGroupScreen = typConnection.dbcConnector.ExecTransaction(strSQLStatement)
            If UpdatePOSTerminalGroupScreen Then
                UpdatePOSTerminalGroupScreen = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not UpdatePOSTerminalGroupScreen Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exc As Exception
            ' The rollback runs before the error is reported, so the handler is called with the
            ' transaction already closed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit or rollback steps as UpdatePOSTerminalGroupScreen;
    ''' the new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertPOSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As IConnectionVars) As Boolean
        InsertPOSTerminalGroupScreen = False
        Try
            Dim strSQLStatement As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQLStatement = GetSQL_Insert_POSTerminalGroupScreen(typPOSTerminalGroupScreen, typConnection)
            InsertPOSTerminalGroupScreen = typConnection.dbcConnector.ExecTransaction(strSQLStatement)
            If InsertPOSTerminalGroupScreen Then
                InsertPOSTerminalGroupScreen = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertPOSTerminalGroupScreen Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it, so a later
                ' GetErrorException call does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch exc As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the object's ID is used to pick the row, so the object needs nothing else filled in.
    ''' </summary>
    Public Shared Function DeletePOSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As IConnectionVars) As Boolean
        DeletePOSTerminalGroupScreen = False
        Try
            Dim strSQLStatement As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQLStatement = GetSQL_Delete_POSTerminalGroupScreen(typPOSTerminalGroupScreen, typConnection)
            DeletePOSTerminalGroupScreen = typConnection.dbcConnector.ExecTransaction(strSQLStatement)
            If DeletePOSTerminalGroupScreen Then
                DeletePOSTerminalGroupScreen = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not DeletePOSTerminalGroupScreen Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch exc As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region


#Region "SQL Statement Functions"

    ''' <summary>
    ''' Writes only the two link columns; ID is not part of the statement. For POSScreenGroupID 3
    ''' and POSScreenID 12, the statement ends with "VALUES ( 3, 12 )". The values are joined to the
    ''' text without quotes, so they must be numeric.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_POSTerminalGroupScreen = ""
        Try
            With typPOSTerminalGroupScreen
                GetSQL_Insert_POSTerminalGroupScreen = " INSERT INTO [POSTerminalGroupScreen] "
                GetSQL_Insert_POSTerminalGroupScreen += " ( "
                GetSQL_Insert_POSTerminalGroupScreen += "  [POSTerminalGroupID] "
                GetSQL_Insert_POSTerminalGroupScreen += ", [POSScreenID] "
                GetSQL_Insert_POSTerminalGroupScreen += " ) "
                GetSQL_Insert_POSTerminalGroupScreen += " VALUES "
                GetSQL_Insert_POSTerminalGroupScreen += " ( "
                ' POSScreenGroupID goes into the POSTerminalGroupID column, the reverse of the
                ' mapping in the Populate functions.
                GetSQL_Insert_POSTerminalGroupScreen += "  " & .POSScreenGroupID
                GetSQL_Insert_POSTerminalGroupScreen += ", " & .POSScreenID
                GetSQL_Insert_POSTerminalGroupScreen += " ) "
            End With
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
            GetSQL_Insert_POSTerminalGroupScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Rewrites both link columns of the row matching .ID. For ID 7, group 3 and screen 12, this
    ''' gives "SET [POSTerminalGroupID] = 3, [POSScreenID] = 12 WHERE [ID] = 7", with extra spaces.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_POSTerminalGroupScreen = ""
        Try
            With typPOSTerminalGroupScreen
                GetSQL_Update_POSTerminalGroupScreen = " UPDATE [POSTerminalGroupScreen] "
                GetSQL_Update_POSTerminalGroupScreen += " SET "
                GetSQL_Update_POSTerminalGroupScreen += "  [POSTerminalGroupID] = " & .POSScreenGroupID
                GetSQL_Update_POSTerminalGroupScreen += ", [POSScreenID] = " & .POSScreenID
                GetSQL_Update_POSTerminalGroupScreen += " WHERE "
                GetSQL_Update_POSTerminalGroupScreen += " [ID] "
                GetSQL_Update_POSTerminalGroupScreen += " = "
                ' The ID is appended with &= just after " = ", so the statement ends with the bare
                ' number.
                GetSQL_Update_POSTerminalGroupScreen &= .ID
            End With
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
            GetSQL_Update_POSTerminalGroupScreen = ""
        End Try
    End Function

    Public Shared Function GetSQL_Delete_POSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_POSTerminalGroupScreen = ""
        Try
            ' Produces "DELETE [POSTerminalGroupScreen] WHERE [ID] = n", which relies on SQL
            ' Server accepting DELETE without FROM.
            GetSQL_Delete_POSTerminalGroupScreen = " DELETE [POSTerminalGroupScreen] "
            GetSQL_Delete_POSTerminalGroupScreen += " WHERE "
            GetSQL_Delete_POSTerminalGroupScreen += " [ID] = " & typPOSTerminalGroupScreen.ID
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
            GetSQL_Delete_POSTerminalGroupScreen = ""
        End Try
    End Function

#End Region

#Region "Database Object Functions"

    ''' <summary>
    ''' Because both joins are INNER, a link row is returned only when its terminal group and its
    ''' screen rows both exist. sCondition is placed after the joins and before ORDER BY, so it must
    ''' be empty or a full clause that starts with WHERE and uses the ptgs, ptg and ps aliases.
    ''' </summary>
    Public Shared Function GetSQL_POSTerminalGroupScreen(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_POSTerminalGroupScreen = ""
        Try
            GetSQL_POSTerminalGroupScreen = " SELECT "
            GetSQL_POSTerminalGroupScreen += "  [ptgs].[ID] "
            GetSQL_POSTerminalGroupScreen += ", [ptgs].[POSTerminalGroupID] "
            GetSQL_POSTerminalGroupScreen += ", [ptg].Name AS [POSScreenGroupName] "
            GetSQL_POSTerminalGroupScreen += ", [ptgs].[POSScreenID] "
            GetSQL_POSTerminalGroupScreen += ", [ps].Name AS [POSScreenName] "
            GetSQL_POSTerminalGroupScreen += " FROM [POSTerminalGroupScreen] [ptgs] "
            GetSQL_POSTerminalGroupScreen += " INNER JOIN [POSTerminalGroup] [ptg] ON [ptg].[ID] = [ptgs].[POSTerminalGroupID] "
            GetSQL_POSTerminalGroupScreen += " INNER JOIN [POSScreen] [ps] ON [ps].[ID] = [ptgs].[POSScreenID] "
            GetSQL_POSTerminalGroupScreen += sCondition
            ' The fixed order by group ID, then screen ID, decides which row the single-object
            ' overload picks as row 0.
            GetSQL_POSTerminalGroupScreen += " ORDER BY [ptgs].[POSTerminalGroupID] "
            GetSQL_POSTerminalGroupScreen += ", [ptgs].[POSScreenID] "
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
            GetSQL_POSTerminalGroupScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into the clause " WHERE [ptgs].[ID] = n" and hands it to the string overload.
    ''' When no row matches, Populate sees an empty dataset and returns a default object.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroupScreen(ByVal lPOSTerminalGroupScreenID As Long, ByVal typConnection As IConnectionVars) As cls_POSTerminalGroupScreen
        GetPOSTerminalGroupScreen = New cls_POSTerminalGroupScreen
        Try
            GetPOSTerminalGroupScreen = GetPOSTerminalGroupScreen(" WHERE [ptgs].[ID] = " & lPOSTerminalGroupScreenID, typConnection)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads only row 0. If the clause matches several rows, the result is the one with the lowest
    ''' group ID and then the lowest screen ID.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroupScreen(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSTerminalGroupScreen
        GetPOSTerminalGroupScreen = New cls_POSTerminalGroupScreen
        Try
            Dim sSQLStatement As String = ""
            sSQLStatement = GetSQL_POSTerminalGroupScreen(typConnection, sSearchClause)
            ' If GetSQL_POSTerminalGroupScreen fails, it returns an empty string, and that string
            ' is passed to GetDataSet as it is.
            GetPOSTerminalGroupScreen = Populate_POSTerminalGroupScreen(typConnection.dbcConnector.GetDataSet(sSQLStatement), typConnection, 0)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row as a list. The list is empty when nothing matches or when an
    ''' error is caught before Populate runs.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroupScreens(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSTerminalGroupScreen)
        GetPOSTerminalGroupScreens = New List(Of cls_POSTerminalGroupScreen)
        Try
            Dim sSQLStatement As String = ""
            sSQLStatement = GetSQL_POSTerminalGroupScreen(typConnection, sSearchClause)
            GetPOSTerminalGroupScreens = Populate_POSTerminalGroupScreens(typConnection.dbcConnector.GetDataSet(sSQLStatement), typConnection)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
