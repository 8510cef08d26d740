' Maps rows of the TMS_TransportPackageManifestLine table to cls_TMS_TransportPackageManifestLine
' objects and builds the SQL that reads, inserts, updates and deletes them. Read calls flow from
' the Get methods through GetSQL_TMS_TransportPackageManifestLine to the connector's GetDataSet
' and then into Populate_TMS_TransportPackageManifestLineList. Insert and update each wrap one
' generated statement in a Begin, Exec and Commit transaction on the connector held by the
' IConnectionVars argument, rolling back on any failure. Errors go to the same argument's handler
' rather than being rethrown, so callers see a False result, a blank or Nothing object, or an
' empty or partial list.
Option Explicit On
Option Strict On

Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

''' <summary>
''' All members are Shared and keep no state of their own; every call takes its connector and error
''' handler from the IConnectionVars passed in.
''' </summary>
Public Class clsTransportPackageManifestLine
#Region "Populate Items"

    ''' <summary>
    ''' Expects the first table of the dataset to carry the six columns named below; any other table
    ''' is ignored.
    ''' </summary>
    Public Shared Function Populate_TMS_TransportPackageManifestLineList(ByVal dtsDataset As DataSet,
                                                          ByVal typConnection As IConnectionVars) As List(Of cls_TMS_TransportPackageManifestLine)
        Dim colCreatedItems As New List(Of cls_TMS_TransportPackageManifestLine)
        Dim enuTrueFalseErrorType As TrueFalseErrorType

        Try

            ' Only FalseResult means there are rows to read; any other non-error result adds
            ' nothing, so the caller gets an empty list.
            enuTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enuTrueFalseErrorType <> TrueFalseErrorType.Error Then
                If enuTrueFalseErrorType = TrueFalseErrorType.FalseResult Then

                    For Each drrow As DataRow In dtsDataset.Tables(0).Rows
                        Dim cDTItem As New cls_TMS_TransportPackageManifestLine

                        ' CLng throws on a DBNull value, and the Catch then returns the rows
                        ' already added, so a null in row 3 yields a list of two items.
                        cDTItem.ID = CLng(drrow.Item("ID"))
                        cDTItem.TransportPackageID = CLng(drrow.Item("TransportPackageID"))
                        cDTItem.ManifestLineID = CLng(drrow.Item("ManifestLineID"))
                        cDTItem.ConsignmentID = CLng(drrow.Item("ConsignmentID"))
                        cDTItem.CNItemLineID = CLng(drrow.Item("CNItemLineID"))
                        cDTItem.ManifestID = CLng(drrow.Item("ManifestID"))

                        colCreatedItems.Add(cDTItem)
                    Next
                End If
            Else
                ' The dataset check failed, so the connector's stored exception is reported
                ' instead of one raised here.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return colCreatedItems
    End Function

#End Region

#Region "Update Primary Item"
    ''' <summary>
    ''' Updates the row whose ID matches the object; it returns True only if both the execute and
    ''' the commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_TransportPackageManifestLine(ByVal typTMS_TransportPackageManifestLine As cls_TMS_TransportPackageManifestLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bMethodSuccess As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_TMS_TransportPackageManifestLine(typTMS_TransportPackageManifestLine, typConnection)

            bMethodSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit runs only after a successful execute, so a False from either step reaches the
            ' rollback below.
            If bMethodSuccess = True Then bMethodSuccess = typConnection.dbcConnector.CommitTransaction()

            If bMethodSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            ' An exception can arrive after the transaction began, so it is rolled back here as
            ' well before reporting.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bMethodSuccess

    End Function
#End Region

#Region "Insert Item"

    ''' <summary>
    ''' Same transaction pattern as the update, but with the INSERT built below.
    ''' </summary>
    Public Shared Function InsertTMS_TransportPackageManifestLine(ByVal typTMS_TransportPackageManifestLine As cls_TMS_TransportPackageManifestLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bMethodSuccess As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_TMS_TransportPackageManifestLine(typTMS_TransportPackageManifestLine, typConnection)

            bMethodSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bMethodSuccess = True Then bMethodSuccess = typConnection.dbcConnector.CommitTransaction()

            If bMethodSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Once reported, the connector's stored error is cleared so a later failure check
                ' does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bMethodSuccess

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the inserted row does not take it from the object.
    ''' Values are the Long properties written as text; TransportPackageID 12 and ManifestLineID 40
    ''' give "12, 40" in the VALUES list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TransportPackageManifestLine(ByVal typTMS_TransportPackageManifestLine As cls_TMS_TransportPackageManifestLine, ByVal typConnection As IConnectionVars) As String
        Dim sInsertSQL As String = ""
        Try
            With typTMS_TransportPackageManifestLine
                sInsertSQL = " INSERT INTO [TMS_TransportPackageManifestLine] "
                sInsertSQL &= " ( "
                sInsertSQL &= "  [TransportPackageID] "
                sInsertSQL &= ", [ManifestLineID] "
                sInsertSQL &= ", [ConsignmentID] "
                sInsertSQL &= ", [CNItemLineID] "
                sInsertSQL &= ", [ManifestID] "
                sInsertSQL &= " ) "
                sInsertSQL &= " VALUES "
                sInsertSQL &= " ( "
                sInsertSQL &= "  " & .TransportPackageID
                sInsertSQL &= ", " & .ManifestLineID
                sInsertSQL &= ", " & .ConsignmentID
                sInsertSQL &= ", " & .CNItemLineID
                sInsertSQL &= ", " & .ManifestID
                sInsertSQL &= " ) "
            End With
        Catch excError As Exception
            ' On failure the caller receives a statement that executes LogCriticalError with this
            ' method's name instead of the intended insert.
            sInsertSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sInsertSQL

    End Function

    ''' <summary>
    ''' Copies links for a whole set of manifest lines in one statement; sTableName names a table or
    ''' view whose ID column holds TMS_ManifestLine IDs and is aliased ManifestLine. Because the
    ''' join to TMS_TransportPackageLine is one to many, a manifest line whose package has three
    ''' package lines produces three inserted rows.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TransportPackageManifestLineFromManifest(ByVal sTableName As String, ByVal typConnection As IConnectionVars, Optional ByVal lstPlanningIDs As List(Of Long) = Nothing) As String
        Try
            Dim sInsertSQL As String = " INSERT INTO [TMS_TransportPackageManifestLine] "
            sInsertSQL &= " ( "
            sInsertSQL &= "  [TransportPackageID] "
            sInsertSQL &= ", [ManifestLineID] "
            sInsertSQL &= ", [ConsignmentID] "
            sInsertSQL &= ", [CNItemLineID] "
            sInsertSQL &= ", [ManifestID] "
            sInsertSQL &= " ) "
            sInsertSQL &= " SELECT "
            sInsertSQL &= "  TMS_TransportPackage.ID "
            sInsertSQL &= ", ManifestLine.ID "
            sInsertSQL &= ", TMS_TransportPackageLine.ConsignmentID "
            sInsertSQL &= ", TMS_TransportPackageLine.CNItemLineID "
            sInsertSQL &= ", TMS_ManifestLine.ManifestID "
            ' sTableName is placed into the SQL as given, so it must already be a valid table
            ' reference.
            sInsertSQL &= " FROM " & sTableName & " AS ManifestLine" & vbNewLine
            sInsertSQL &= " INNER JOIN TMS_ManifestLine ON TMS_ManifestLine.ID = ManifestLine.ID" & vbNewLine
            sInsertSQL &= " INNER JOIN TMS_TransportPackage ON TMS_TransportPackage.ID = TMS_ManifestLine.TransportPackageID " & vbNewLine
            sInsertSQL &= " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = TMS_TransportPackage.ID " & vbNewLine
            ' Nothing applies no filter; an empty list becomes IN(NULL), which matches no rows, so
            ' nothing is inserted; a list of 5 and 7 gives IN(5,7) on PrevPlanningID.
            If Not lstPlanningIDs Is Nothing Then
                sInsertSQL &= " WHERE TMS_TransportPackageLine.PrevPlanningID IN(" + If(lstPlanningIDs.Count = 0, "NULL", String.Join(",", lstPlanningIDs)) + ")"
            End If

            Return sInsertSQL
        Catch excError As Exception
            ' Returns the LogCriticalError statement in place of the insert, as the single-row
            ' builder does.
            Dim sInsertSQL As String = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return sInsertSQL
        End Try
    End Function

#End Region

#Region "GetSQL_Update_TMS_TransportPackageManifestLine"
    ''' <summary>
    ''' Rewrites all five link columns of the row with the object's ID; the values come from the
    ''' object as it stands, so unset properties overwrite stored ones with their defaults.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TransportPackageManifestLine(ByVal typTMS_TransportPackageManifestLine As cls_TMS_TransportPackageManifestLine, ByVal typConnection As IConnectionVars) As String
        Dim sUpdateSQL As String = ""
        Try
            With typTMS_TransportPackageManifestLine
                sUpdateSQL = " UPDATE [TMS_TransportPackageManifestLine] "
                sUpdateSQL &= " SET "
                sUpdateSQL &= " [TransportPackageID] = " & .TransportPackageID
                sUpdateSQL &= ", [ManifestLineID] = " & .ManifestLineID
                sUpdateSQL &= ", [ConsignmentID] = " & .ConsignmentID
                sUpdateSQL &= ", [CNItemLineID] = " & .CNItemLineID
                sUpdateSQL &= ", [ManifestID] = " & .ManifestID
                sUpdateSQL &= " WHERE "
                sUpdateSQL &= " [ID] = " & .ID
            End With
        Catch excError As Exception
            ' If building fails, the update transaction executes this LogCriticalError statement
            ' instead.
            sUpdateSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sUpdateSQL

    End Function
#End Region

#Region "GetSQL_Delete_TMS_TransportPackageManifestLine"
    ''' <summary>
    ''' Only builds the DELETE for the object's ID; nothing here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TransportPackageManifestLine(ByVal typTMS_TransportPackageManifestLine As cls_TMS_TransportPackageManifestLine, ByVal typConnection As IConnectionVars) As String
        Try
            Dim sDeleteSQL As String = " DELETE [TMS_TransportPackageManifestLine] "
            sDeleteSQL &= " WHERE "
            sDeleteSQL &= " [ID] = " & typTMS_TransportPackageManifestLine.ID
            Return sDeleteSQL
        Catch excError As Exception
            Dim sInsertSQL As String = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return sInsertSQL
        End Try

    End Function
#End Region

#Region "GetSQL_TMS_TransportPackageManifestLine"
    ''' <summary>
    ''' sCondition is appended right after the FROM clause, so it must begin with a space and its
    ''' keyword, such as " WHERE [ManifestID] = 9"; the default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TransportPackageManifestLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            Dim sSelectSQL As String = " SELECT "
            sSelectSQL &= "  [ID] "
            sSelectSQL &= ", [TransportPackageID] "
            sSelectSQL &= ", [ManifestLineID] "
            sSelectSQL &= ", [ConsignmentID] "
            sSelectSQL &= ", [CNItemLineID] "
            sSelectSQL &= ", [ManifestID] "
            sSelectSQL &= " FROM [TMS_TransportPackageManifestLine] "
            sSelectSQL &= sCondition
            Return sSelectSQL
        Catch excError As Exception
            Dim sInsertSQL As String = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return sInsertSQL
        End Try
    End Function
#End Region

#Region "Get Primary from DB"

    ''' <summary>
    ''' Turns an ID such as 55 into " WHERE [ID] = 55" and passes it to the string overload. That
    ''' overload catches its own errors, so its result, which may be Nothing, replaces the blank
    ''' object created here.
    ''' </summary>
    Public Shared Function GetTMS_TransportPackageManifestLine(ByVal lTMS_TransportPackageManifestLineID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_TransportPackageManifestLine
        Dim typTMS_TransportPackageManifestLine As New cls_TMS_TransportPackageManifestLine
        Try
            typTMS_TransportPackageManifestLine = GetTMS_TransportPackageManifestLine(" WHERE [ID] = " & lTMS_TransportPackageManifestLineID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TransportPackageManifestLine
    End Function

    ''' <summary>
    ''' Returns the first row the clause matches, or a new blank object when none match; if reading
    ''' throws, it returns Nothing. With several matches, which one comes first depends on the
    ''' database, since the generated SQL has no ORDER BY.
    ''' </summary>
    Public Shared Function GetTMS_TransportPackageManifestLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_TransportPackageManifestLine
        Dim typTMS_TransportPackageManifestLine As cls_TMS_TransportPackageManifestLine = Nothing
        Try
            Dim lstTMS_TransportPackageManifestLines As List(Of cls_TMS_TransportPackageManifestLine)
            Dim sSQL As String = GetSQL_TMS_TransportPackageManifestLine(typConnection, sSearchClause)
            lstTMS_TransportPackageManifestLines = Populate_TMS_TransportPackageManifestLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstTMS_TransportPackageManifestLines.Count > 0 Then
                typTMS_TransportPackageManifestLine = lstTMS_TransportPackageManifestLines.Item(0)
            Else
                typTMS_TransportPackageManifestLine = New cls_TMS_TransportPackageManifestLine
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TransportPackageManifestLine
    End Function

#End Region

#Region "Get Primary List from DB"

    ''' <summary>
    ''' Returns every row the clause matches, in the order the dataset supplies them; if reading
    ''' throws, the empty list created here is returned.
    ''' </summary>
    Public Shared Function GetTMS_TransportPackageManifestLineList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_TransportPackageManifestLine)
        Dim lstTMS_TransportPackageManifestLines As New List(Of cls_TMS_TransportPackageManifestLine)
        Try
            Dim sSQL As String = GetSQL_TMS_TransportPackageManifestLine(typConnection, sSearchClause)
            ' The list that Populate returns replaces the one created above, so a row that fails
            ' to convert part way through leaves only the rows before it.
            lstTMS_TransportPackageManifestLines = Populate_TMS_TransportPackageManifestLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return lstTMS_TransportPackageManifestLines
    End Function

#End Region


End Class
