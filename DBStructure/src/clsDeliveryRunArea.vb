' Maps rows of the DeliveryRunArea table, which pairs a delivery run with a pickup/delivery area,
' to and from cls_DeliveryRunArea objects. The GetSQL_ builders produce plain SQL text by
' concatenating values. The update, insert and list-save methods send that text through
' typConnection.dbcConnector. The read methods run the SELECT builder and pass the resulting
' DataView to Populate_DeliveryRunArea. Each method reports exceptions through
' typConnection.chlHandler.Err_Handler instead of throwing, so callers see failure only as False,
' a default object or fallback SQL text.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection

Public Class clsDeliveryRunArea


#Region " DeliveryRunArea Table Specific Population and Saving Procedures "

    ''' <summary>
    ''' Builds one object from row iRow of the view. A missing view or table is reported using the
    ''' connector's last stored error. An iRow at or past the end leaves the object at its defaults,
    ''' so a query that returns no rows, read with iRow 0, yields a blank object rather than
    ''' Nothing. A DBNull in any of the three columns makes CLng throw; the exception is caught and
    ''' the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_DeliveryRunArea(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As IConnectionVars) As cls_DeliveryRunArea

        Dim typDeliveryRunArea As New cls_DeliveryRunArea

        Try

            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf dtvLines.Count > iRow Then

                Dim rowLine As DataRowView = dtvLines(iRow)

                With typDeliveryRunArea
                    .ID = CLng(rowLine.Item("ID"))
                    .DeliveryRunID = CLng(rowLine.Item("DeliveryRunID"))
                    .PickupDeliveryAreaID = CLng(rowLine.Item("PickupDeliveryAreaID"))
                End With

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDeliveryRunArea

    End Function

#End Region

#Region " Update Function "

    ''' <summary>
    ''' Runs a single UPDATE in its own transaction: begin, execute, commit. If execute or commit
    ''' returns False, the transaction is rolled back and the connector's stored error is reported.
    ''' An exception takes the same rollback path. True therefore means the change was committed.
    ''' </summary>
    Public Shared Function UpdateDeliveryRunArea(ByVal typDeliveryRunArea As cls_DeliveryRunArea, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_DeliveryRunArea(typDeliveryRunArea, typConnection)

            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit runs only after the statement succeeded, and its result replaces blnOK, so a
            ' failed commit still leads to the rollback below.
            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnOK Then

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnOK

    End Function

#End Region

#Region " Insert Function "

    ''' <summary>
    ''' Follows the same begin, execute, commit or rollback sequence as UpdateDeliveryRunArea. On
    ''' failure it also clears the connector's stored error after reporting it. The new identity
    ''' value is not read back, so typDeliveryRunArea.ID is unchanged after a successful insert.
    ''' </summary>
    Public Shared Function InsertDeliveryRunArea(ByVal typDeliveryRunArea As cls_DeliveryRunArea, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_DeliveryRunArea(typDeliveryRunArea, typConnection)

            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnOK

    End Function

#End Region

#Region " Save List of DeliveryRunAreas Functions "

    ''' <summary>
    ''' Writes each area of the run as one statement, chosen by state. An area flagged _IsDeleted
    ''' gives a DELETE, a positive ID gives an UPDATE, and anything else gives an INSERT. For
    ''' example, ID 0 with _IsDeleted False is inserted, but ID 0 with _IsDeleted True still
    ''' produces DELETE ... WHERE [ID] = 0. No transaction is begun, committed or rolled back here;
    ''' that is left to the caller.
    ''' </summary>
    Public Shared Function SaveDeliveryRunAreas(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As IConnectionVars) As Boolean

        Try

            Dim sSQL As String

            For Each typArea As cls_DeliveryRunArea In typDeliveryRun.DeliveryRunAreas

                ' Set before the SQL is built, so every statement writes the run's current ID
                ' whatever the area held before.
                typArea.DeliveryRunID = typDeliveryRun.ID   'Refresh the DeliveryRunID

                If typArea._IsDeleted Then
                    sSQL = GetSQL_Delete_DeliveryRunArea(typArea, typConnection)
                ElseIf typArea.ID > 0 Then
                    sSQL = GetSQL_Update_DeliveryRunArea(typArea, typConnection)
                Else
                    sSQL = GetSQL_Insert_DeliveryRunArea(typArea, typConnection)
                End If

                ' Stops at the first failing statement; statements already executed for earlier
                ' areas are not undone here.
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

#End Region

#Region " SQL Operations - Insert_Table, Update_Table, GetTableSQL "

    ''' <summary>
    ''' Builds an INSERT that names only DeliveryRunID and PickupDeliveryAreaID, leaving ID to the
    ''' database. The Long values are appended as numeric literals, so run 12 and area 5 give VALUES
    ''' ( 12, 5 ). If building fails, the text returned is a call to the LogCriticalError procedure
    ''' naming this method, instead of a partial statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DeliveryRunArea(ByVal typDeliveryRunArea As cls_DeliveryRunArea, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRunArea

                sSQL = " INSERT INTO [DeliveryRunArea] "
                sSQL &= " ( "

                '(Don't insert ID)
                sSQL &= "  [DeliveryRunID] "
                sSQL &= ", [PickupDeliveryAreaID] "

                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                '(Don't insert ID)
                sSQL &= "  " & .DeliveryRunID
                sSQL &= ", " & .PickupDeliveryAreaID

                sSQL &= " ) "

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets both link columns and matches on ID alone, so ID 7 ends the statement with WHERE [ID] =
    ''' 7. On failure it returns the same EXEC fallback text as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryRunArea(ByVal typDeliveryRunArea As cls_DeliveryRunArea, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRunArea

                sSQL = " UPDATE [DeliveryRunArea] "
                sSQL &= " SET "

                '(Don't update ID)
                sSQL &= " [DeliveryRunID] = " & .DeliveryRunID
                sSQL &= ", [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID
                sSQL &= " WHERE "
                sSQL &= " [ID] = " & .ID

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes a single row by its ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DeliveryRunArea(ByVal typDeliveryRunArea As cls_DeliveryRunArea, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String

        Try

            sSQL = " DELETE [DeliveryRunArea] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDeliveryRunArea.ID

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended exactly as given after the FROM clause, which already ends in a
    ''' space, so it must carry its own keyword, as in WHERE [ID] = 3. With the default empty
    ''' string, every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_DeliveryRunArea(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String

        Try

            sSQL = " SELECT "

            sSQL &= "  [ID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= ", [PickupDeliveryAreaID] "

            sSQL &= " FROM [DeliveryRunArea] "
            sSQL &= sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the string overload. When no row matches, the
    ''' result is a default object, not Nothing.
    ''' </summary>
    Public Shared Function GetDeliveryRunArea(ByVal lDeliveryRunAreaID As Long, ByVal typConnection As IConnectionVars) As cls_DeliveryRunArea

        Dim typDeliveryRunArea As New cls_DeliveryRunArea

        Try

            typDeliveryRunArea = GetDeliveryRunArea(" WHERE [ID] = " & lDeliveryRunAreaID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDeliveryRunArea

    End Function

    ''' <summary>
    ''' Only the first row of the result is used. If anything throws, the error is reported and a
    ''' fresh default object is returned.
    ''' </summary>
    Public Shared Function GetDeliveryRunArea(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_DeliveryRunArea

        Try

            Dim sSQL As String = GetSQL_DeliveryRunArea(typConnection, sSearchClause)

            Return Populate_DeliveryRunArea(typConnection.dbcConnector.GetDataView(sSQL), 0, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return New cls_DeliveryRunArea

    End Function

#End Region

End Class
