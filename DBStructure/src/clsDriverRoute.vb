' Reads, creates and updates TMS_DriverRoute rows, each holding a driver's order position for one
' consignment on one manifest line. Every query is plain text: a caller-built WHERE clause is
' appended to the SELECT from GetSQL_DriverRoute, and the rows are mapped into cls_TMS_DriverRoute
' objects by Populate_TMS_DriverRouteList (all rows) or PopulateDriverRoute (first row only).
' SaveDriverRoutes looks up each relevant consignment through GetDriverRoute and then calls either
' UpdateDriverRoute or InsertDriverRoute. Each of those writes runs in its own transaction on the
' shared connector. Errors go to the connection's handler instead of being thrown, so callers see
' an empty list, an unchanged object or False.
Imports LANTAVIA.Enums
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

''' <summary>
''' Holds only shared methods and no state of its own; all database access and error reporting go
''' through the IConnectionVars passed to each call.
''' </summary>
Public Class clsDriverRoute

    ''' <summary>
    ''' Builds one filter that matches this driver's routes for the given consignments and passes it
    ''' to the string overload. It selects consignments by the same rule SaveDriverRoutes uses when
    ''' writing (a delivery, or a pickup not yet picked up), so reads and writes agree on which
    ''' consignments carry a route. A manifest ID of zero or less drops the manifest filter.
    ''' </summary>
    Public Shared Function GetDriverRoutes(ByVal lDriverID As Long, ByVal lManifestID As Long, ByVal lstConsignments As List(Of cls_TMS_DriverConsignment), ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverRoute)

        ' An empty input returns an empty list without querying the database.
        If lstConsignments.Count <= 0 Then Return New List(Of cls_TMS_DriverRoute)

        ' For example, a pickup with PickedUp = 1 is excluded, while a delivery is kept whatever
        ' its PickedUp value.
        Dim lstConsignmentsWithoutRouteReference As List(Of cls_TMS_DriverConsignment) = lstConsignments.Where(Function(l) l.DeliveryPickup = "D" OrElse (l.DeliveryPickup = "P" And l.PickedUp = 0)).ToList
        ' When every consignment is a completed pickup, no query runs, because the OR group below
        ' would otherwise be empty.
        If lstConsignmentsWithoutRouteReference.Count <= 0 Then Return New List(Of cls_TMS_DriverRoute)

        Dim sbSearchClause As New Text.StringBuilder

        ' The clause is appended after the derived table in GetSQL_DriverRoute, so the bare column
        ' names refer to that subquery's columns.
        sbSearchClause.Append(String.Format(" WHERE DriverID = {0}", lDriverID))
        If lManifestID > 0 Then sbSearchClause.Append(String.Format(" AND ManifestID = {0}", lManifestID))

        If lstConsignmentsWithoutRouteReference.Count > 0 Then sbSearchClause.Append(" AND (")

        For i As Integer = 0 To lstConsignmentsWithoutRouteReference.Count - 1
            Dim typConsignment As cls_TMS_DriverConsignment = lstConsignmentsWithoutRouteReference(i)

            If i > 0 Then sbSearchClause.Append(" OR ")
            sbSearchClause.Append(String.Format(" (ManifestLineID = {0} AND ConsignmentID = {1}) ", typConsignment.ManifestLineID, typConsignment.ConsignmentID))

        Next

        If lstConsignmentsWithoutRouteReference.Count > 0 Then sbSearchClause.Append(") ")

        Return GetDriverRoutes(sbSearchClause.ToString, typConnection)

    End Function

    ''' <summary>
    ''' sSearchClause must be empty or begin with WHERE, because it is appended directly after the
    ''' SELECT. An empty result gives an empty list. A database error or an exception is reported to
    ''' the handler and also gives an empty list, so callers cannot tell "no rows" from "failed" by
    ''' the result alone.
    ''' </summary>
    Public Shared Function GetDriverRoutes(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverRoute)

        Dim dtsDataset As DataSet
        Dim lstDriverRoutes As New List(Of cls_TMS_DriverRoute)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DriverRoute(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.NotEmpty

                    ' The populate method checks for emptiness again itself, so it can also be
                    ' called directly with any dataset.
                    lstDriverRoutes = Populate_TMS_DriverRouteList(dtsDataset, typConnection)

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstDriverRoutes

    End Function

    ''' <summary>
    ''' Maps every row of the first table into a new object. Columns other than the two audit
    ''' columns are assigned without a DBNull check, so a null in them raises an exception, which is
    ''' caught here. The list is then returned holding only the rows mapped before that one.
    ''' </summary>
    Public Shared Function Populate_TMS_DriverRouteList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverRoute)

        Dim lst_TMS_DriverRoute As New List(Of cls_TMS_DriverRoute)
        Dim enmResult As TrueFalseErrorType

        Try

            enmResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmResult <> TrueFalseErrorType.Error Then
                If enmResult = TrueFalseErrorType.NotEmpty Then
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_DriverRoute As New cls_TMS_DriverRoute
                        typTMS_DriverRoute.ID = drwRow("ID")
                        typTMS_DriverRoute.ManifestID = drwRow("ManifestID")
                        typTMS_DriverRoute.ManifestLineID = drwRow("ManifestLineID")
                        typTMS_DriverRoute.DriverID = drwRow("DriverID")
                        typTMS_DriverRoute.ConsignmentID = drwRow("ConsignmentID")
                        typTMS_DriverRoute.ItemNo = drwRow("ItemNo")
                        typTMS_DriverRoute.OrderPosition = drwRow("OrderPosition")
                        ' The audit columns may be null; in that case the property keeps the value
                        ' a new cls_TMS_DriverRoute starts with.
                        If Not IsDBNull(drwRow("LastUpdated")) Then typTMS_DriverRoute.LastUpdated = drwRow("LastUpdated")
                        If Not IsDBNull(drwRow("LastUpdatedBy")) Then typTMS_DriverRoute.LastUpdatedBy = drwRow("LastUpdatedBy")
                        lst_TMS_DriverRoute.Add(typTMS_DriverRoute)
                        drwRow = Nothing
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported here.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lst_TMS_DriverRoute

    End Function

    ''' <summary>
    ''' Fills the caller's object in place from the first row that matches sCondition, a full WHERE
    ''' clause. Callers decide whether a row was found by checking ID &gt; 0 afterwards. When
    ''' nothing matches or an error occurs, the caller's object keeps the values it already had.
    ''' </summary>
    Public Shared Sub PopulateDriverRoute(ByVal typDriverRoute As cls_TMS_DriverRoute, ByVal sCondition As String, ByVal typConnection As IConnectionVars)

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim enmRet As TrueFalseErrorType

            sSQL = GetSQL_DriverRoute(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            enmRet = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case enmRet

                Case TrueFalseErrorType.NotEmpty
                    ' Any further matching rows are ignored. The query has no ORDER BY, so when
                    ' several rows match, the database decides which one comes first.
                    Dim drwRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    typDriverRoute.ID = drwRow("ID")
                    typDriverRoute.ManifestID = drwRow("ManifestID")
                    typDriverRoute.ManifestLineID = drwRow("ManifestLineID")
                    typDriverRoute.DriverID = drwRow("DriverID")
                    typDriverRoute.ConsignmentID = drwRow("ConsignmentID")
                    typDriverRoute.ItemNo = drwRow("ItemNo")
                    typDriverRoute.OrderPosition = drwRow("OrderPosition")
                    If Not IsDBNull(drwRow("LastUpdated")) Then typDriverRoute.LastUpdated = drwRow("LastUpdated")
                    If Not IsDBNull(drwRow("LastUpdatedBy")) Then typDriverRoute.LastUpdatedBy = drwRow("LastUpdatedBy")
                    drwRow = Nothing

                Case TrueFalseErrorType.Empty
                    typDriverRoute = New cls_TMS_DriverRoute

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' For each delivery or not-yet-picked-up pickup, updates the existing route's order position
    ''' or inserts a new route. Each write commits on its own, so a failure partway through leaves
    ''' the earlier consignments saved. The result is True only if every write succeeded, and an
    ''' empty list returns True at once.
    ''' </summary>
    Public Shared Function SaveDriverRoutes(ByVal lDriverID As Long, lUserID As Long, typDriverConsignmentList As List(Of cls_TMS_DriverConsignment), ByVal typConnection As IConnectionVars) As Boolean

        Dim blnRet As Boolean = True

        Try

            If typDriverConsignmentList.Count <= 0 Then Return True

            If blnRet = True Then ' First save TMS_DriverRoute

                For Each typConsignment In typDriverConsignmentList

                    If (typConsignment.DeliveryPickup = "P" AndAlso typConsignment.PickedUp = 0) Or typConsignment.DeliveryPickup = "D" Then

                        Dim typDriverRoute As cls_TMS_DriverRoute = GetDriverRoute(lDriverID, typConsignment, typConnection)

                        If typDriverRoute.ID > 0 Then 'Route exists, update
                            ' Only OrderPosition comes from the consignment; the other stored
                            ' fields, including LastUpdatedBy, are written back unchanged, while
                            ' LastUpdated is set to the server time by the update SQL.
                            typDriverRoute.OrderPosition = typConsignment.DriverRouteOrderPosition
                            ' The remaining consignments are still written after a failure; "And
                            ' blnRet" keeps the result False once any single write has failed.
                            blnRet = clsDriverRoute.UpdateDriverRoute(typDriverRoute, typConnection) And blnRet
                        Else
                            typDriverRoute = New cls_TMS_DriverRoute
                            With typConsignment
                                typDriverRoute.ConsignmentID = .ConsignmentID
                                typDriverRoute.DriverID = lDriverID
                                typDriverRoute.ManifestID = .ManifestID
                                typDriverRoute.ManifestLineID = .ManifestLineID
                                ' The route's ItemNo is taken from the consignment's OrderNo.
                                typDriverRoute.ItemNo = .OrderNo
                                ' The insert SQL uses the server's GetDate() for LastUpdated, so
                                ' this client time only lives on the in-memory object.
                                typDriverRoute.LastUpdated = Date.Now
                                typDriverRoute.LastUpdatedBy = lUserID
                                typDriverRoute.OrderPosition = .DriverRouteOrderPosition
                            End With
                            ' On success InsertDriverRoute stores the new identity in
                            ' typDriverRoute.ID.
                            blnRet = clsDriverRoute.InsertDriverRoute(typDriverRoute, typConnection) And blnRet
                        End If

                    End If

                Next

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception stops the loop, so the remaining consignments are skipped; routes
            ' already committed stay in the database.
            Return False

        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Runs the UPDATE in its own transaction. Each step (begin, execute, commit) runs only if the
    ''' one before succeeded, and any False result leads to a rollback and an error report. The
    ''' Boolean result is returned.
    ''' </summary>
    Public Shared Function UpdateDriverRoute(ByVal typDriverRoute As cls_TMS_DriverRoute, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnRet As Boolean

        Try
            Dim sSQL As String = ""

            blnRet = typConnection.dbcConnector.BeginTransaction

            If blnRet = True Then
                sSQL = GetSQL_Update_TMS_DriverRoute(typDriverRoute, typConnection)
                blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If blnRet = True Then
                blnRet = typConnection.dbcConnector.CommitTransaction
            End If

            If blnRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit steps as UpdateDriverRoute, and also writes the
    ''' generated key back into the caller's object.
    ''' </summary>
    Public Shared Function InsertDriverRoute(ByVal typDriverRoute As cls_TMS_DriverRoute, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try
            Dim blnRet As Boolean = True

            blnRet = typConnection.dbcConnector.BeginTransaction
            If blnRet = True Then
                sSQL = GetSQL_Insert_TMS_DriverRoute(typDriverRoute, typConnection)
                blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If blnRet = True Then
                ' The identity is read right after the INSERT and before the commit, on the same
                ' connector. The ID is set even if the commit then fails, although the method
                ' returns False in that case.
                typDriverRoute.ID = typConnection.dbcConnector.Identity
            End If

            If blnRet = True Then
                blnRet = typConnection.dbcConnector.CommitTransaction
            End If

            If blnRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Uses the same driver, consignment and manifest line key as GetDriverRoute but returns only
    ''' whether a row with ID &gt; 0 was found. ManifestID is not part of this key.
    ''' </summary>
    Public Shared Function DriverRouteExistsForConsignment(ByVal lDriverID As Long, ByVal typConsignment As cls_TMS_DriverConsignment, ByVal typConnection As IConnectionVars) As Boolean
        DriverRouteExistsForConsignment = False
        Try
            Dim typDriverRoute As New cls_TMS_DriverRoute
            Dim sSQL As String = ""
            sSQL = String.Format(" WHERE DriverID = {0} AND ConsignmentID = {1} AND ManifestLineID = {2}", lDriverID, typConsignment.ConsignmentID, typConsignment.ManifestLineID)
            PopulateDriverRoute(typDriverRoute, sSQL, typConnection)
            If typDriverRoute.ID > 0 Then DriverRouteExistsForConsignment = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is the whole filter and must begin with WHERE. The result is True only when
    ''' PopulateDriverRoute loads a row with ID &gt; 0.
    ''' </summary>
    Public Shared Function DriverRouteExists(ByVal lDriverID As Long, ByVal sCondition As String, ByVal typConnection As IConnectionVars) As Boolean

        DriverRouteExists = False
        Try
            Dim typDriverRoute As New cls_TMS_DriverRoute
            Dim sSQL As String = ""
            sSQL = GetSQL_DriverRoute(typConnection, sCondition)
            PopulateDriverRoute(typDriverRoute, sCondition, typConnection)

            If typDriverRoute.ID > 0 Then DriverRouteExists = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Never returns Nothing. When no route exists, the result is a new object whose ID is whatever
    ''' a fresh cls_TMS_DriverRoute holds, and SaveDriverRoutes treats anything not above zero as
    ''' "insert".
    ''' </summary>
    Public Shared Function GetDriverRoute(ByVal lDriverID As Long, ByVal typConsignment As cls_TMS_DriverConsignment, ByVal typConnection As IConnectionVars) As cls_TMS_DriverRoute

        Dim typDriverRoute As New cls_TMS_DriverRoute

        Try
            Dim sSQL As String = ""
            ' The key is driver, consignment and manifest line; a route for the same consignment
            ' under another driver is not found.
            sSQL = String.Format(" WHERE DriverID = {0} AND ConsignmentID = {1} AND ManifestLineID = {2}", lDriverID, typConsignment.ConsignmentID, typConsignment.ManifestLineID)
            PopulateDriverRoute(typDriverRoute, sSQL, typConnection)
            Return typDriverRoute

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDriverRoute

    End Function


    ''' <summary>
    ''' Only builds the DELETE text for the single row with the object's ID; it does not run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DriverRoute(ByVal typDriverRoute As cls_TMS_DriverRoute, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE FROM [TMS_DriverRoute] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typDriverRoute.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wrapping the table in a subquery aliased [TMS_DriverRoute] lets the appended condition use
    ''' bare column names. An empty condition selects every route. The condition is appended exactly
    ''' as given, so it must carry its own WHERE.
    ''' </summary>
    Public Shared Function GetSQL_DriverRoute(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += " * FROM ( SELECT " & vbNewLine
            sSQL += "  DriverRoute.[ID] " & vbNewLine
            sSQL += ", DriverRoute.[ManifestID] " & vbNewLine
            sSQL += ", DriverRoute.[ManifestLineID] " & vbNewLine
            sSQL += ", DriverRoute.[DriverID] " & vbNewLine
            sSQL += ", DriverRoute.[ConsignmentID] " & vbNewLine
            sSQL += ", DriverRoute.[ItemNo] " & vbNewLine
            sSQL += ", DriverRoute.[OrderPosition] " & vbNewLine
            sSQL += ", DriverRoute.[LastUpdated] " & vbNewLine
            sSQL += ", DriverRoute.[LastUpdatedBy] " & vbNewLine
            sSQL += "  FROM [TMS_DriverRoute] DriverRoute " & vbNewLine
            sSQL += "  ) AS [TMS_DriverRoute] "
            sSQL += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order. ID is left out so the
    ''' database generates it, and InsertDriverRoute reads it back through Identity. LastUpdated is
    ''' taken from the server clock, not from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_DriverRoute(ByVal typTMS_Driver As cls_TMS_DriverRoute, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typTMS_Driver
                sSQL = " INSERT INTO [TMS_DriverRoute] "
                sSQL += " ( "
                sSQL += "  [ManifestID] "
                sSQL += ", [ManifestLineID] "
                sSQL += ", [DriverID] "
                sSQL += ", [ConsignmentID] "
                sSQL += ", [ItemNo] "
                sSQL += ", [OrderPosition] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [LastUpdatedBy] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "" & .ManifestID
                sSQL += ", " & .ManifestLineID
                sSQL += ", " & .DriverID
                sSQL += ", " & .ConsignmentID
                sSQL += ", " & .ItemNo
                sSQL += ", " & .OrderPosition
                sSQL += ", GetDate() "
                sSQL += ", " & .LastUpdatedBy
                sSQL += " ) "
            End With

        Catch ex As Exception
            ' On failure the method returns a call to the LogCriticalError procedure with this
            ' method's name instead of an empty string, so the transaction that runs this text
            ' executes that call instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites every column except ID for the row whose ID equals the object's ID. LastUpdated
    ''' is always set to the server time, whatever the object holds.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_DriverRoute(ByVal typTMS_DriverRoute As cls_TMS_DriverRoute, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_DriverRoute
                sSQL = " UPDATE [TMS_DriverRoute] SET "
                sSQL += "  [ManifestID] = " & .ManifestID
                sSQL += ", [ManifestLineID] = " & .ManifestLineID
                sSQL += ", [DriverID] = " & .DriverID
                sSQL += ", [ConsignmentID] = " & .ConsignmentID
                sSQL += ", [ItemNo] = " & .ItemNo
                sSQL += ", [OrderPosition] = " & .OrderPosition
                sSQL += ", [LastUpdated] = GetDate() "
                sSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += "" & .ID

            End With

        Catch ex As Exception
            ' As in the insert builder, an exception yields a LogCriticalError call in place of
            ' the UPDATE text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

End Class
