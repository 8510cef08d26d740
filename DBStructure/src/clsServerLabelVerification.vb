Imports LANTAVIA.Enums
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection


''' <summary>
''' Data-access helpers for the ServerLabelVerification table. Every member is Shared and takes
''' the connection whose connector runs the SQL and whose handler receives each error, so
''' failures are reported through the handler and not returned as exceptions.
''' </summary>
Public Class clsServerLabelVerification

#Region "Basic Getters and Setters Functions for Entity cls_ServerLabelVerification"
    ' This Function takes in a DataSet of table ServerLabelVerification and returns a List of cls_ServerLabelVerification entities
    Public Shared Function Populate_ServerLabelVerificationList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ServerLabelVerification)
        ' Every path through this function returns this same list, so an empty result stands
        ' both for no rows and for a failed read.
        Dim typServerLabelVerificationList As New List(Of cls_ServerLabelVerification)
        Dim eEmptyDataSet As TrueFalseErrorType

        Try
            eEmptyDataSet = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' DatasetIsEmpty answers Yes, No or Error. Yes leaves the list empty, while Error
            ' reports the exception stored on the connector.
            If eEmptyDataSet <> TrueFalseErrorType.Error Then
                If eEmptyDataSet = TrueFalseErrorType.No Then
                    'If there are entries in the collection Then loop through and populate every entry into a list of cls_ServerLabelVerification
                    Dim dRow As DataRow
                    ' Only the first table is read, with columns looked up by name, so the
                    ' SELECT built below must keep these names. Every column here is numeric,
                    ' so a NULL in any of them makes CLng or CInt throw, and the catch then
                    ' returns only the rows added before that one.
                    For Each dRow In dtsDataset.Tables(0).Rows
                        Dim typServerLabelVerification As New cls_ServerLabelVerification
                        typServerLabelVerification.ID = CLng(dRow("ID"))
                        typServerLabelVerification.ManifestID = CLng(dRow("ManifestID"))
                        typServerLabelVerification.BulkSlipID = CLng(dRow("BulkSlipID"))
                        typServerLabelVerification.ShortLabelVerifyFlag = CInt(dRow("ShortLabelVerifyFlag"))
                        typServerLabelVerificationList.Add(typServerLabelVerification)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            'show any error that may have occurred And return the list 
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typServerLabelVerificationList
    End Function

    ' This Function takes in a cls_ServerLabelVerification and updates the correct row in the database
    Public Shared Function UpdateServerLabelVerification(ByVal typServerLabelVerification As cls_ServerLabelVerification, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Becomes True only when both the statement and the commit succeed.
        Dim bCommitted As Boolean = False

        Try
            'Start db transaction
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_ServerLabelVerification(typServerLabelVerification, typConnection)
            ' The transaction wraps a single UPDATE. A False result skips the commit and leads
            ' to the rollback below.
            bCommitted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bCommitted Then
                'Commit the transaction
                bCommitted = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Reached both when the statement failed and when the commit itself failed, so
            ' either case is rolled back and reported.
            If Not bCommitted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Some kind of error occurred. Roll back the transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCommitted
    End Function

    ' This Function takes in a cls_ServerLabelVerification and Inserts a row in the database
    Public Shared Function InsertServerLabelVerification(ByVal typServerLabelVerification As cls_ServerLabelVerification, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Becomes True only when both the statement and the commit succeed.
        Dim bCommitted As Boolean = False

        Try
            'Start db transaction
            typConnection.dbcConnector.BeginTransaction()

            ' ID is not in the column list, so the stored row's ID is not taken from the
            ' entity, and the entity's ID is not changed here.
            Dim sSQL As String = GetSQL_Insert_ServerLabelVerification(typServerLabelVerification, typConnection)
            bCommitted = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit the transaction if no errors occurred
            If bCommitted Then
                bCommitted = typConnection.dbcConnector.CommitTransaction()
            End If

            ' If an error occurred then handle it
            If Not bCommitted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been passed to the
                ' handler.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            'Some kind of error occurred. Roll back the transaction
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCommitted
    End Function

    ' This Function takes in a cls_ServerLabelVerification and checks if it already exists in the database
    ' If it exists Then it updates the row otherwise it inserts it as a new row
    Public Shared Function SaveServerLabelVerification(ByVal typServerLabelVerification As cls_ServerLabelVerification, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Insert is chosen only when the lookup result has ID 0, and any other ID goes to
        ' Update. An entity with ID 57 that ends up in Insert is stored without that ID,
        ' because the insert leaves ID out.
        If GetServerLabelVerification(typServerLabelVerification.ID, typConnection).ID = 0 Then
            Return InsertServerLabelVerification(typServerLabelVerification, typConnection)
        Else
            Return UpdateServerLabelVerification(typServerLabelVerification, typConnection)
        End If
    End Function

    ' This Function takes in a cls_ServerLabelVerification and returns an SQL Statement to insert it in the database
    Public Shared Function GetSQL_Insert_ServerLabelVerification(ByVal typServerLabelVerification As cls_ServerLabelVerification, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typServerLabelVerification
                strSQL = " INSERT INTO [ServerLabelVerification] "
                strSQL += " ( "
                strSQL += "  [ManifestID] "
                strSQL += ", [BulkSlipID] "
                strSQL += ", [ShortLabelVerifyFlag] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' All three values are written as numeric literals, and none passes through
                ' Str2SQL. For ManifestID 7, BulkSlipID 12 and ShortLabelVerifyFlag 0, the
                ' values read ( 7, 12, 0 ).
                strSQL += "  " & .ManifestID
                strSQL += ", " & .BulkSlipID
                strSQL += ", " & .ShortLabelVerifyFlag
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' If building fails, the returned text is a LogCriticalError call naming this
            ' method, so a caller that executes the result runs that call in place of the
            ' insert.
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' This Function takes in a cls_ServerLabelVerification and returns an SQL Statement to Update it in the database
    Public Shared Function GetSQL_Update_ServerLabelVerification(ByVal typServerLabelVerification As cls_ServerLabelVerification, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typServerLabelVerification
                strSQL = " UPDATE [ServerLabelVerification] "
                strSQL += " SET "
                ' Every column but ID is overwritten from the entity, so fields left unset on
                ' it replace the stored values.
                strSQL += " [ManifestID] = " & .ManifestID
                strSQL += ", [BulkSlipID] = " & .BulkSlipID
                strSQL += ", [ShortLabelVerifyFlag] = " & .ShortLabelVerifyFlag
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                ' For ID 42 the statement ends with WHERE [ID] = 42.
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    'This Function takes in a cls_ServerLabelVerification And returns an SQL Statement to Delete it in the database
    Public Shared Function GetSQL_Delete_ServerLabelVerification(ByVal typServerLabelVerification As cls_ServerLabelVerification, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String

        Try
            ' This only builds the statement and does not run it. Only the entity's ID is
            ' used.
            strSQL = " DELETE [ServerLabelVerification] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typServerLabelVerification.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' This Function returns a string that represent the SQL Statement to get ServerLabelVerification
    Public Shared Function GetSQL_ServerLabelVerification(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String

        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [ManifestID] "
            strSQL += ", [BulkSlipID] "
            strSQL += ", [ShortLabelVerifyFlag] "
            strSQL += " FROM [ServerLabelVerification] "
            ' sCondition is appended as given and must carry its own keyword, as in " WHERE
            ' [ManifestID] = 7". The default empty condition selects every row.
            strSQL += sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' This Function takes in a ServerLabelVerificationID and returns the cls_ServerLabelVerification entity specified by that ID
    Public Shared Function GetServerLabelVerification(ByVal lServerLabelVerificationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ServerLabelVerification
        Dim typServerLabelVerification As New cls_ServerLabelVerification

        Try
            ' For ID 42 the clause passed on is " WHERE [ID] = 42".
            typServerLabelVerification = GetServerLabelVerification(" WHERE [ID] = " & lServerLabelVerificationID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typServerLabelVerification
    End Function

    ' This Function takes in a WHERE clause and returns the cls_ServerLabelVerification entity that matches the WHERE clause
    Public Shared Function GetServerLabelVerification(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ServerLabelVerification
        Try
            'Call function to get SQL To Get the ServerLabelVerification
            Dim strSQL As String = GetSQL_ServerLabelVerification(typConnection, sSearchClause)
            Dim typServerLabelVerificationList As List(Of cls_ServerLabelVerification) = Populate_ServerLabelVerificationList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            ' Only the first matching row is returned, and without an ORDER BY in the clause
            ' the row that comes first is not fixed. No match gives a new entity.
            If typServerLabelVerificationList.Count > 0 Then
                Return typServerLabelVerificationList(0)
            End If
            Return New cls_ServerLabelVerification()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_ServerLabelVerification()
    End Function

    ' This Function takes in a WHERE clause and returns the cls_ServerLabelVerification entities that match that WHERE clause
    Public Shared Function GetServerLabelVerificationList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ServerLabelVerification)
        Dim typList As New List(Of cls_ServerLabelVerification)
        Try
            Dim strSQL As String = GetSQL_ServerLabelVerification(typConnection, sSearchClause)
            ' An empty list comes back both when nothing matches and when the read fails.
            typList = Populate_ServerLabelVerificationList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typList
    End Function

#End Region
End Class
