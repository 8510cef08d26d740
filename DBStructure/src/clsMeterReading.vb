' Moves meter readings between the MeterReading table and cls_MeterReading objects. Reads run a
' SELECT built by GetSQL_MeterReading, load it through dbcConnector.GetDataView and map each row
' in Populate_MeterReadingList. Writes use the GetSQL_Insert, Update and Delete builders. The save
' routines walk a consignment's lines and item lines and pick one statement per reading:
' _IsDeleted comes first, then an ID above zero means update, otherwise insert. UpdateMeterReading
' and InsertMeterReading begin and commit their own transaction, while the save routines only call
' ExecTransaction or ExecSQL. Errors in every method go to chlHandler.Err_Handler instead of
' propagating to the caller.
Imports System.Collections.Generic

Imports CentralHandlerLibrary.modVarLib
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports Newtonsoft.Json.Linq
Imports LANTAVIA.Enums
Imports DBConnector.DBConn

''' <summary>
''' Holds only Shared methods and no fields, so every call depends only on its arguments and the
''' IConnectionVars it is handed.
''' </summary>
Public Class clsMeterReading

#Region "Populate Procedures"

    ''' <summary>
    ''' Converts each visible row of the view into a cls_MeterReading, so any RowFilter already set
    ''' on dtvReadings limits the result. A missing view or table is reported using the connector's
    ''' last error exception and gives an empty list. An exception part-way through is reported too,
    ''' and the rows converted before it stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_MeterReadingList(dtvReadings As DataView, typConnection As IConnectionVars) As List(Of cls_MeterReading)

        Dim Results As New List(Of cls_MeterReading)
        Try

            If dtvReadings IsNot Nothing AndAlso dtvReadings.Table IsNot Nothing Then
                For Each drwrow As DataRowView In dtvReadings
                    Dim MeterReading As New cls_MeterReading

                    ' These CType conversions need non-null column values; a DBNull here throws,
                    ' and the Catch below reports it after the earlier rows have been added.
                    MeterReading.ID = CType(drwrow.Item("ID"), Long)
                    MeterReading.ReferenceTypeID = CType(drwrow.Item("ReferenceTypeID"), Long)
                    MeterReading.ReferenceID = CType(drwrow.Item("ReferenceID"), Long)
                    MeterReading.ReferenceLineID = CType(drwrow.Item("ReferenceLineID"), Long)
                    MeterReading.LineNumber = CType(drwrow.Item("LineNumber"), Integer)
                    ' DBNull.ToString gives an empty string, so a null Code, Description or Value
                    ' becomes "" rather than failing.
                    MeterReading.Code = drwrow.Item("Code").ToString
                    MeterReading.Description = drwrow.Item("Description").ToString
                    MeterReading.Value = drwrow.Item("Value").ToString
                    MeterReading.RecordingTypeID = CType(drwrow.Item("RecordingTypeID"), Long)
                    MeterReading.Latitude = CType(drwrow.Item("Latitude"), Double)
                    MeterReading.Longitude = CType(drwrow.Item("Longitude"), Double)
                    ' Only the two date columns are null-checked; a null date leaves the property
                    ' at its default value.
                    If Not IsDBNull(drwrow.Item("CreatedDateTime")) Then
                        MeterReading.CreatedDateTime = CType(drwrow.Item("CreatedDateTime"), Date)
                    End If
                    MeterReading.CreatedByID = CType(drwrow.Item("CreatedByID"), Long)
                    If Not IsDBNull(drwrow.Item("ValueEnteredDateTime")) Then
                        MeterReading.ValueEnteredDateTime = CType(drwrow.Item("ValueEnteredDateTime"), Date)
                    End If
                    MeterReading.ValueEnteredByID = CType(drwrow.Item("ValueEnteredByID"), Long)
                    ' A reading whose Code and Description are both empty, including both null, is
                    ' flagged _IsDeleted, so the save routines later issue a DELETE for it instead
                    ' of an update.
                    If MeterReading.Code = "" And MeterReading.Description = "" Then
                        MeterReading._IsDeleted = True
                    End If
                    Results.Add(MeterReading)
                    drwrow = Nothing
                Next
            Else
                ' Reached when GetDataView or the caller supplied no view or table; the error
                ' shown is whatever the connector last recorded.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned in every case, so callers get an empty or partial list rather than Nothing.
        Return Results

    End Function
    ''' <summary>
    ''' Finds the grdConsignmentMeterReading table in the same DataSet as the item-line view and
    ''' filters it to this item. For example, an item with ID 42 gives the filter "ReferenceLineID =
    ''' 42". On an exception typItem.MeterReadings is left unchanged.
    ''' </summary>
    Public Shared Sub PopulateItemReadings(ByVal typItem As cls_TMS_CNItemLine, ByVal dtvItemLines As DataView, ByVal typConsignmentLine As cls_TMS_ConsignmentLine, ByVal typConnection As IConnectionVars)
        Try
            Dim dtvMeterReadings As New DataView(dtvItemLines.Table.DataSet.Tables("grdConsignmentMeterReading"))
            dtvMeterReadings.RowFilter = "ReferenceLineID = " & typItem.ID
            typItem.MeterReadings = Populate_MeterReadingList(dtvMeterReadings, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
#Region "Update Procedures"
    ''' <summary>
    ''' Runs a single UPDATE in its own transaction. It returns True only when both the statement
    ''' and the commit succeed; any other outcome is rolled back and reported.
    ''' </summary>
    Public Shared Function UpdateMeterReading(typMeterReading As cls_MeterReading, typConnection As IConnectionVars) As Boolean
        Dim valid As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_MeterReading(typMeterReading, typConnection)
            valid = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit is attempted only after a successful statement, and its result overwrites
            ' valid, so a failed commit also leads to the rollback below.
            If valid Then valid = typConnection.dbcConnector.CommitTransaction()

            If Not valid Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return valid
    End Function
#End Region

#Region "Insert Procedures"
    ''' <summary>
    ''' Same flow as UpdateMeterReading but with an INSERT. After a failed statement or commit it
    ''' also calls ClearErrorException once the error has been reported.
    ''' </summary>
    Public Shared Function InsertMeterReading(ByVal typMeterReading As cls_MeterReading, typConnection As IConnectionVars) As Boolean

        Dim valid As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MeterReading(typMeterReading, typConnection)
            valid = typConnection.dbcConnector.ExecTransaction(sSQL)
            If valid Then valid = typConnection.dbcConnector.CommitTransaction()

            If Not valid Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return valid

    End Function

#End Region

#Region "Save Procedures"
    ''' <summary>
    ''' Saves every reading of a consignment with ExecTransaction but never begins or commits a
    ''' transaction itself. IDs in DeletedReadings are removed first. Then each consignment line's
    ''' item readings are saved, followed by the line's own readings when the status check passes.
    ''' The first statement that fails makes the method return False at once.
    ''' </summary>
    Public Shared Function SaveMeterReading(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnIsValid As Boolean = True
        Try

            If typConsignment.DeletedReadings.Count > 0 Then
                ' For example, DeletedReadings holding 5 and 9 produces "DELETE FROM MeterReading
                ' WHERE ID IN (5,9)". The Count check avoids sending an empty IN list.
                Dim sSQL As String = "DELETE FROM MeterReading WHERE ID IN (" & String.Join(",", typConsignment.DeletedReadings) & ")"
                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            ' If the bulk delete failed, no reading is processed and False is returned.
            If blnIsValid Then
                For Each typConsignmentLines In typConsignment.ConsignmentLines
                    For Each typItem In typConsignmentLines.CNItemLines
                        For Each typMeterReading As cls_MeterReading In typItem.MeterReadings
                            ' Each reading is re-keyed to the current consignment, the reference
                            ' type looked up for REFERENCE_TYPE, and the owning item before its
                            ' SQL is built. That way, readings created in memory are inserted with
                            ' the right parent IDs.
                            typMeterReading.ReferenceID = typConsignment.ID
                            typMeterReading.ReferenceTypeID = clsParamVar.GetID(typConnection, "REFERENCE_TYPE", 1, ReturnTypes.Code, False)
                            typMeterReading.ReferenceLineID = typItem.ID
                            ' _IsDeleted is tested before ID, so a flagged reading is deleted even
                            ' if it was edited. An unflagged reading with ID 12 is updated, and
                            ' one with ID 0 is inserted.
                            If typMeterReading._IsDeleted Then
                                Dim sSQL As String = GetSQL_Delete_MeterReading(typMeterReading, typConnection)
                                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
                            ElseIf typMeterReading.ID > 0 Then
                                Dim sSQL As String = GetSQL_Update_MeterReading(typMeterReading, typConnection)
                                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
                            Else
                                Dim sSQL As String = GetSQL_Insert_MeterReading(typMeterReading, typConnection)
                                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
                            End If
                            ' Statements already run in this loop are not undone here; any
                            ' rollback is up to whoever controls the transaction.
                            If Not blnIsValid Then Return False
                        Next
                    Next
                    ' Line-level readings are saved only when the consignment's PhysicalStatusID
                    ' equals the ID that clsParamVar.GetID returns for CONSIGN_OPER_STATUS with
                    ' -2. Otherwise those readings are left untouched.
                    If typConsignment.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -2, ReturnTypes.Code, False) Then
                        For Each typMeterReading As cls_MeterReading In typConsignmentLines.MeterReadings
                            typMeterReading.ReferenceID = typConsignment.ID
                            typMeterReading.ReferenceTypeID = clsParamVar.GetID(typConnection, "REFERENCE_TYPE", 1, ReturnTypes.Code, False)
                            ' Line-level readings take the consignment line's ID as
                            ' ReferenceLineID, while item readings above take the item's ID. The
                            ' two kinds share the table and are told apart by this column.
                            typMeterReading.ReferenceLineID = typConsignmentLines.ID
                            If typMeterReading._IsDeleted Then
                                Dim sSQL As String = GetSQL_Delete_MeterReading(typMeterReading, typConnection)
                                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
                            ElseIf typMeterReading.ID > 0 Then
                                Dim sSQL As String = GetSQL_Update_MeterReading(typMeterReading, typConnection)
                                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
                            Else
                                Dim sSQL As String = GetSQL_Insert_MeterReading(typMeterReading, typConnection)
                                blnIsValid = typConnection.dbcConnector.ExecTransaction(sSQL)
                            End If
                            If Not blnIsValid Then Return False
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' On an exception, the method returns whatever blnIsValid held when the exception was
            ' thrown.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnIsValid
    End Function
    ''' <summary>
    ''' Saves only the consignment lines' own readings, with no status check, no DeletedReadings
    ''' pass and no item readings. It runs each statement through ExecSQL instead of
    ''' ExecTransaction.
    ''' </summary>
    Public Shared Function SaveMeterReadingsAfterSplit(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnIsValid As Boolean = True
        Try
            If blnIsValid Then
                For Each typConsignmentLines In typConsignment.ConsignmentLines
                    For Each typMeterReading As cls_MeterReading In typConsignmentLines.MeterReadings
                        ' ReferenceLineID is not reassigned here, so each reading keeps the line
                        ' ID it already carries.
                        typMeterReading.ReferenceID = typConsignment.ID
                        typMeterReading.ReferenceTypeID = clsParamVar.GetID(typConnection, "REFERENCE_TYPE", 1, ReturnTypes.Code, False)
                        If typMeterReading._IsDeleted Then
                            Dim sSQL As String = GetSQL_Delete_MeterReading(typMeterReading, typConnection)
                            blnIsValid = typConnection.dbcConnector.ExecSQL(sSQL)
                        ElseIf typMeterReading.ID > 0 Then
                            Dim sSQL As String = GetSQL_Update_MeterReading(typMeterReading, typConnection)
                            blnIsValid = typConnection.dbcConnector.ExecSQL(sSQL)
                        Else
                            Dim sSQL As String = GetSQL_Insert_MeterReading(typMeterReading, typConnection)
                            blnIsValid = typConnection.dbcConnector.ExecSQL(sSQL)
                        End If
                        ' Stops at the first failed statement; earlier ExecSQL calls are not
                        ' reversed by this method.
                        If Not blnIsValid Then Return False
                    Next
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnIsValid
    End Function
#End Region

#Region "SQL Statements"

    ''' <summary>
    ''' Builds an INSERT whose VALUES follow the same order as the column list. ID is not written.
    ''' CreatedDateTime comes from the server's GetDate() and CreatedByID from chlHandler.UserID, so
    ''' the object's own values for those two fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MeterReading(ByVal typMeterReading As cls_MeterReading, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typMeterReading
                sSQL = " INSERT INTO [MeterReading] "
                sSQL += " ( "
                sSQL += "  [ReferenceTypeID] "
                sSQL += ", [ReferenceID] "
                sSQL += ", [ReferenceLineID] "
                sSQL += ", [LineNumber] "
                sSQL += ", [Code] "
                sSQL += ", [Description] "
                sSQL += ", [Value] "
                sSQL += ", [RecordingTypeID] "
                sSQL += ", [Latitude] "
                sSQL += ", [Longitude] "
                sSQL += ", [CreatedDateTime] "
                sSQL += ", [CreatedByID] "
                sSQL += ", [ValueEnteredDateTime] "
                sSQL += ", [ValueEnteredByID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ReferenceTypeID
                sSQL += ", " & .ReferenceID
                sSQL += ", " & .ReferenceLineID
                sSQL += ", " & .LineNumber
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Value)
                sSQL += ", " & .RecordingTypeID
                ' The invariant culture keeps the decimal point as a dot. Under a comma culture,
                ' 51.5 would otherwise render as "51,5" and be read as two separate values in the
                ' VALUES list.
                sSQL += ", " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", GetDate() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL((.ValueEnteredDateTime))
                sSQL += ", " & .ValueEnteredByID
                sSQL += " ) "

            End With
        Catch ex As Exception
            ' On failure the caller still gets an executable statement naming this method, rather
            ' than a partly built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every stored column except ID, CreatedDateTime and CreatedByID, matching the row by
    ''' ID. The creation fields therefore keep the values written at insert time.
    ''' </summary>
    Public Shared Function GetSQL_Update_MeterReading(ByVal typMeterReading As cls_MeterReading, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typMeterReading

                sSQL = " UPDATE [MeterReading] "
                sSQL += " SET "
                sSQL += " [ReferenceTypeID] = " & .ReferenceTypeID
                sSQL += ", [ReferenceID] = " & .ReferenceID
                sSQL += ", [ReferenceLineID] = " & .ReferenceLineID
                sSQL += ", [LineNumber] = " & .LineNumber
                sSQL += ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [Value] = " & typConnection.dbcConnector.Str2SQL(.Value)
                sSQL += ", [RecordingTypeID] = " & .RecordingTypeID
                sSQL += ", [Latitude] = " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [Longitude] = " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [ValueEnteredDateTime] = " & typConnection.dbcConnector.Date2SQL((.ValueEnteredDateTime))
                sSQL += ", [ValueEnteredByID] = " & .ValueEnteredByID
                sSQL += " WHERE "
                sSQL += " [ID] = " & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes exactly one row, chosen only by the reading's ID; no other field of the object is
    ''' used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MeterReading(ByVal typMeterReading As cls_MeterReading, typConnection As IConnectionVars) As String
        Dim sSQL As String
        Try

            sSQL = " DELETE [MeterReading] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typMeterReading.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Appends sCondition verbatim after the FROM clause, so it must begin with a space and a
    ''' keyword, for example " WHERE [ID] = 7". The default empty condition selects every row. The
    ''' column names match those Populate_MeterReadingList reads.
    ''' </summary>
    Public Shared Function GetSQL_MeterReading(ByVal typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String
        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ReferenceTypeID] "
            sSQL += ", [ReferenceID] "
            sSQL += ", [ReferenceLineID] "
            sSQL += ", [LineNumber] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [Value] "
            sSQL += ", [RecordingTypeID] "
            sSQL += ", [Latitude] "
            sSQL += ", [Longitude] "
            sSQL += ", [CreatedDateTime] "
            sSQL += ", [CreatedByID] "
            sSQL += ", [ValueEnteredDateTime] "
            sSQL += ", [ValueEnteredByID] "
            sSQL += " FROM [MeterReading] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Retrieve Procedures"

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the string overload; when no row matches,
    ''' the caller gets a new, empty cls_MeterReading.
    ''' </summary>
    Public Shared Function GetMeterReading(ByVal lMeterReadingID As Long, typConnection As IConnectionVars) As cls_MeterReading
        Dim typResults = New cls_MeterReading
        Try
            typResults = GetMeterReading(" WHERE [ID] = " & lMeterReadingID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResults
    End Function

    ''' <summary>
    ''' Only the first mapped row is returned, so a clause matching several readings silently drops
    ''' the rest.
    ''' </summary>
    Public Shared Function GetMeterReading(ByVal sSearchClause As String, typConnection As IConnectionVars) As cls_MeterReading

        Try
            Dim sSQL As String = clsMeterReading.GetSQL_MeterReading(typConnection, sSearchClause)
            Dim typResults As List(Of cls_MeterReading) = clsMeterReading.Populate_MeterReadingList(typConnection.dbcConnector.GetDataView(sSQL), typConnection)
            If typResults.Count > 0 Then
                Return typResults(0)
            Else
                Return New cls_MeterReading
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same query path as GetMeterReading but returns every matching reading. An empty list means
    ''' either no matches or an error that has already been reported.
    ''' </summary>
    Public Shared Function GetMeterReadingList(ByVal sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_MeterReading)
        Dim typResults As New List(Of cls_MeterReading)
        Try
            Dim sSQL As String = clsMeterReading.GetSQL_MeterReading(typConnection, sSearchClause)
            typResults = clsMeterReading.Populate_MeterReadingList(typConnection.dbcConnector.GetDataView(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResults
    End Function

#End Region
End Class
