' Maps rows of the POSTerminalGroupMachine table to cls_POSTerminalGroupMachine objects and builds
' the SQL text used to read, insert, update and delete them. Reads go from a Get method to
' GetSQL_POSTerminalGroupMachine with the caller's clause, then through the connector's GetDataSet
' into a Populate method, which also loads each row's till through clsTill.GetTill. Each write
' runs its generated statements inside one connector transaction, commits only when every
' statement succeeded and rolls back otherwise. Errors go to the connection's handler instead of
' being thrown, so callers get a blank object, an empty list, an empty string or False. GetDetails
' serves the lookup interface through the handler's database object rather than a connection.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports CommonLibrary
Imports System.Reflection.MethodBase


''' <summary>
''' Every member except GetDetails is Shared, so the data access needs no instance; GetDetails needs
''' one because it implements iGetDetails.
''' </summary>
Public Class clsPOSTerminalGroupMachine
    Implements iGetDetails

#Region "POSTerminalGroupMachine - Classes - Populate"

    ''' <summary>
    ''' Builds one object from row iRow of the first table. An empty dataset or a connector error
    ''' returns a new blank object. A bad iRow throws before any field is set, so the blank object
    ''' comes back after the handler reports it. A failure on a later column stops there and leaves
    ''' the remaining fields unset.
    ''' </summary>
    Public Shared Function Populate_POSTerminalGroupMachine(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSTerminalGroupMachine
        Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
        Dim dtrDatarow As DataRow

        Try
            ' DatasetIsEmpty answers with three states: data present, no data, or a connector
            ' error that must be read back through GetErrorException.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.IsTrue
                    'No Data Found
                Case TrueFalseErrorType.IsFalse
                    dtrDatarow = dtsDataset.Tables(0).Rows(iRow)
                    With typPOSTerminalGroupMachine
                        .ID = dtrDatarow("ID")
                        ' The table's POSTerminalGroupID column is stored in the POSScreenGroupID
                        ' property, and the SQL builders write it back to that same column.
                        .POSScreenGroupID = dtrDatarow("POSTerminalGroupID")
                        .MachineName = dtrDatarow("MachineName")
                        .FriendlyName = dtrDatarow("FriendlyName")
                        .Active = dtrDatarow("Active")
                        ' Each row costs one more query, because the till is loaded by its ID
                        ' through clsTill.GetTill using the same connection.
                        .Till = clsTill.GetTill(dtrDatarow("TillID"), typConnection)
                    End With
                Case TrueFalseErrorType.Err_Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSTerminalGroupMachine
    End Function

    ''' <summary>
    ''' Maps every row the same way as the single-row version, so N rows cost N till lookups. If a
    ''' row throws, the rows already added are still returned.
    ''' </summary>
    Public Shared Function Populate_POSTerminalGroupMachines(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSTerminalGroupMachine)
        Dim lstPOSTerminalGroupMachine As New List(Of cls_POSTerminalGroupMachine)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.IsTrue
                    'No Data Found
                Case TrueFalseErrorType.IsFalse
                    For Each dtrDatarow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
                        With typPOSTerminalGroupMachine
                            .ID = dtrDatarow("ID")
                            .POSScreenGroupID = dtrDatarow("POSTerminalGroupID")
                            .MachineName = dtrDatarow("MachineName")
                            .FriendlyName = dtrDatarow("FriendlyName")
                            .Active = dtrDatarow("Active")
                            .Till = clsTill.GetTill(dtrDatarow("TillID"), typConnection)
                        End With
                        lstPOSTerminalGroupMachine.Add(typPOSTerminalGroupMachine)
                    Next
                Case TrueFalseErrorType.Err_Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSTerminalGroupMachine
    End Function

#End Region

#Region "POSTerminalGroupMachine - Classes - Update"

    ''' <summary>
    ''' Updates the row whose ID matches the object, inside its own transaction. Failure of either
    ''' the execute or the commit rolls back and reports the connector's stored error; the return
    ''' value is True only when the commit succeeded.
    ''' </summary>
    Public Shared Function UpdatePOSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim bSuccess As Boolean = False

        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_POSTerminalGroupMachine(typPOSTerminalGroupMachine, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit is attempted only after the statement ran; a failed commit also falls
            ' into the rollback branch below.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

#End Region

#Region "POSTerminalGroupMachine - Classes - Insert"

    ''' <summary>
    ''' Replaces rather than adds: every row with the same MachineName is deleted, then the new row
    ''' is inserted, all in one transaction. For example, if rows 3 and 7 both hold a given machine
    ''' name, both go and one new row takes their place; if the insert fails, the rollback restores
    ''' rows 3 and 7.
    ''' </summary>
    Public Shared Function InsertPOSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String
        Dim bSuccess As Boolean = False

        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_DeleteAll_POSTerminalGroupMachine(typPOSTerminalGroupMachine.MachineName, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            sSQL = GetSQL_Insert_POSTerminalGroupMachine(typPOSTerminalGroupMachine, typConnection)
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The insert runs only if the delete succeeded, so both must succeed before the
            ' commit.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored error is cleared after being reported, so a later call does not
                ' report this stale exception again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' Any exception, including one raised while building the SQL, undoes whatever part of
            ' the transaction had already run.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "POSTerminalGroupMachine - Classes - Delete"

    ''' <summary>
    ''' Removes a single row matched by ID only; other rows for the same machine name stay.
    ''' </summary>
    Public Shared Function DeletePOSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim bSuccess As Boolean = False

        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Delete_POSTerminalGroupMachine(typPOSTerminalGroupMachine, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

#End Region

#Region "POSTerminalGroupMachine - Classes - SQL"

    ''' <summary>
    ''' The ID column is left out, so the database supplies it. Strings pass through Str2SQL for
    ''' quoting, while the group ID, till ID and Active values are appended as their plain text. A
    ''' missing Till makes .Till.ID throw, and the method then returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typPOSTerminalGroupMachine
                sSQL = " INSERT INTO [POSTerminalGroupMachine] "

                sSQL += " ( "
                sSQL += "  [POSTerminalGroupID] "
                sSQL += ", [MachineName] "
                sSQL += ", [FriendlyName] "
                sSQL += ", [TillID] "
                sSQL += ", [Active] "
                sSQL += " ) "

                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .POSScreenGroupID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.MachineName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FriendlyName)
                sSQL += ", " & .Till.ID
                sSQL += ", " & .Active
                sSQL += " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every column, MachineName included, for the row with the object's ID. Unlike the
    ''' insert, it removes no other rows with the same name; IsExist_POSMachine with lExceptID set
    ''' to this ID checks for that case.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSTerminalGroupMachine
                sSQL = " UPDATE [POSTerminalGroupMachine] "
                sSQL += " SET "
                sSQL += "  [POSTerminalGroupID] = " & .POSScreenGroupID
                sSQL += ", [MachineName] = " & typConnection.dbcConnector.Str2SQL(.MachineName)
                sSQL += ", [FriendlyName] = " & typConnection.dbcConnector.Str2SQL(.FriendlyName)
                sSQL += ", [TillID] = " & .Till.ID
                sSQL += ", [Active] = " & .Active
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Matches on MachineName alone, so it removes every row for that machine whatever its ID; the
    ''' insert relies on this to keep one row per name.
    ''' </summary>
    Public Shared Function GetSQL_DeleteAll_POSTerminalGroupMachine(ByVal sMachineName As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSTerminalGroupMachine] "
            sSQL += " WHERE "
            sSQL += " MachineName = " & typConnection.dbcConnector.Str2SQL(sMachineName)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Matches on ID alone and so removes at most one row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSTerminalGroupMachine(ByVal typPOSTerminalGroupMachine As cls_POSTerminalGroupMachine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try


            sSQL = " DELETE [POSTerminalGroupMachine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typPOSTerminalGroupMachine.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
    ''' own keyword. For example, " WHERE [ID] = 5" yields "... FROM [POSTerminalGroupMachine]
    ''' WHERE [ID] = 5". An empty condition selects every row, and with no ORDER BY the row order is
    ''' left to the database.
    ''' </summary>
    Public Shared Function GetSQL_POSTerminalGroupMachine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [POSTerminalGroupID] "
            sSQL += ", [MachineName] "
            sSQL += ", [FriendlyName] "
            sSQL += ", [TillID] "
            sSQL += ", [Active] "
            sSQL += " FROM [POSTerminalGroupMachine] "
            sSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

#End Region

#Region "POSTerminalGroupMachine - Classes - Get"

    ''' <summary>
    ''' Turns the ID into a clause such as " WHERE [ID] = 12" and hands it to the String overload;
    ''' overload resolution picks that overload by the argument type.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroupMachine(ByVal lPOSTerminalGroupMachineID As Long, ByVal typConnection As IConnectionVars) As cls_POSTerminalGroupMachine
        Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
        Try
            typPOSTerminalGroupMachine = GetPOSTerminalGroupMachine(" WHERE [ID] = " & lPOSTerminalGroupMachineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSTerminalGroupMachine
    End Function

    ''' <summary>
    ''' Only the first returned row is mapped, so a clause matching several rows yields whichever
    ''' row the database returns first.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroupMachine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSTerminalGroupMachine
        Dim typPOSTerminalGroupMachine As New cls_POSTerminalGroupMachine
        Dim sSQL As String
        Try
            sSQL = GetSQL_POSTerminalGroupMachine(typConnection, sSearchClause)
            typPOSTerminalGroupMachine = Populate_POSTerminalGroupMachine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSTerminalGroupMachine
    End Function

    ''' <summary>
    ''' Returns every matching row; on any failure the list is empty or holds the rows mapped before
    ''' the failure.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroupMachines(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSTerminalGroupMachine)
        Dim lstPOSTerminalGroupMachine As New List(Of cls_POSTerminalGroupMachine)
        Dim sSQL As String
        Try
            sSQL = GetSQL_POSTerminalGroupMachine(typConnection, sSearchClause)
            lstPOSTerminalGroupMachine = Populate_POSTerminalGroupMachines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSTerminalGroupMachine
    End Function

#End Region

#Region "POSTerminalGroupMachine - Classes - Is Exist"

    ''' <summary>
    ''' Returns True when some other row already uses this machine name, ignoring the row whose ID
    ''' is lExceptID. For example, with row 4 named POS-A, passing 4 while editing row 4 gives
    ''' False, while the default of 0 gives True. bExist is only returned when an exception skips
    ''' the Select.
    ''' </summary>
    Public Shared Function IsExist_POSMachine(ByVal sMachineName As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bExist As Boolean = False

        Try
            Dim dtsDataSet As DataSet
            Dim sSQL As String
            sSQL = ""

            sSQL = GetSQL_POSTerminalGroupMachine(typConnection, " WHERE [MachineName] = " & typConnection.dbcConnector.Str2SQL(sMachineName) & " AND [ID] <> " & lExceptID)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An error is reported and treated as not existing, so a failed query never blocks the
            ' caller.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Err_Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.IsFalse
                    Return True
                Case TrueFalseErrorType.IsTrue
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bExist
    End Function

#End Region

#Region "iGetDetails"

    ''' <summary>
    ''' Looks up a machine for the interface: a Code search matches the ID, a Ref search matches
    ''' MachineName against sCode, and a Label search matches MachineName against sDescription. The
    ''' ByRef values are written only when exactly one row matches; otherwise the result is False
    ''' and they keep their values.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Dim sSQL As String
        Dim dtsDataset As DataSet

        Try
            sSQL = ""
            If eSearch <> eSearchField.Code Then
                ' Name searches wrap the query so that TOP 2 can cap the rows; two rows are enough
                ' to prove a name is ambiguous without reading every match.
                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [POSTerminalGroupMachine].[ID], "
            sSQL += "  [POSTerminalGroupMachine].[MachineName] "
            sSQL += " FROM [POSTerminalGroupMachine] "

            If eSearch = eSearchField.Code Then
                sSQL += " WHERE [POSTerminalGroupMachine].[ID] = " & lID
            Else
                ' The derived table is given the table's own name as its alias, so the outer WHERE
                ' can filter on MachineName.
                sSQL += " ) As [POSTerminalGroupMachine] "
                sSQL += " WHERE "

                Select Case eSearch
                    Case eSearchField.Ref
                        sSQL += " MachineName = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Label
                        sSQL += " MachineName = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err_Error
                    chlHandler.Err_Handler(GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.IsTrue
                    Return False
                Case TrueFalseErrorType.IsFalse
                    ' More than one match is treated as not found, because the name does not
                    ' identify a single machine.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

                    ' The code and the description both receive MachineName, since this table has
                    ' no separate code column.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("MachineName")
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("MachineName")
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

#End Region

End Class
