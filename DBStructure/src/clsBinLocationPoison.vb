' Turns rows of the WMS_BinLocationPoison table into cls_WMS_BinLocationPoison objects and builds
' the SQL text to select, insert, update and delete those rows. Reads go from
' GetSQL_WMS_BinLocationPoison to dbcConnector.GetDataSet and then to
' Populate_WMS_BinLocationPoisonList; single-object lookups take the first item of that list.
' SaveBinLocationPoisons replaces a bin location's links by deleting every row for its ID and then
' inserting one row per item in its PoisonSchedules. Errors go to chlHandler.Err_Handler instead
' of being thrown, and a SQL builder that fails returns an EXEC LogCriticalError statement naming
' the method in place of its query.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsBinLocationPoison
    Public Shared Function Populate_WMS_BinLocationPoisonList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_BinLocationPoison)
        Dim lstObjects As New List(Of cls_WMS_BinLocationPoison)
        Dim typWMS_BinLocationPoison As cls_WMS_BinLocationPoison
        Dim enumDatasetStatus As TrueFalseErrorType

        Try
            ' DatasetIsEmpty sorts the result into SQLError, Empty or anything else, and rows are
            ' read only in the last case, so a failed or empty result yields an empty list rather
            ' than Nothing.
            enumDatasetStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enumDatasetStatus

                Case TrueFalseErrorType.SQLError
                    ' No exception was thrown here, so the connector's stored error from
                    ' GetErrorException is the one reported.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

                Case TrueFalseErrorType.Empty

                Case Else
                    ' Only the first table is read, and each column goes through CType to Long, so
                    ' a DBNull in ID, BinLocationID or PoisonScheduleID raises inside the loop and
                    ' the list keeps only the rows converted before it.
                    For Each drow As DataRow In dtsDataset.Tables(0).Rows
                        typWMS_BinLocationPoison = New cls_WMS_BinLocationPoison
                        typWMS_BinLocationPoison.ID = CType(drow.Item("ID"), Long)
                        typWMS_BinLocationPoison.BinLocationID = CType(drow.Item("BinLocationID"), Long)
                        typWMS_BinLocationPoison.PoisonScheduleID = CType(drow.Item("PoisonScheduleID"), Long)
                        lstObjects.Add(typWMS_BinLocationPoison)
                        drow = Nothing
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        ' Returned even after a caught exception, so callers may get a partly filled list.
        Return lstObjects
    End Function

    ''' <summary>
    ''' Returns False straight away if the delete fails. With an empty PoisonSchedules the result is
    ''' the delete's success, and the bin location is left with no links.
    ''' </summary>
    Public Shared Function SaveBinLocationPoisons(ByVal typBinLocation As LANTAVIA.Entities.cls_WMS_BinLocation, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccessful As Boolean
        Dim sQuery As String
        Try

            'Delete all entries for this Bin Location id
            sQuery = "DELETE FROM WMS_BinLocationPoison " &
                     "WHERE BinLocationID = " & typBinLocation.ID
            ' Deleting first means the inserts below leave exactly the entries of PoisonSchedules
            ' for this bin location. If it fails, nothing is inserted.
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sQuery)
            If Not bSuccessful Then
                Return False
            End If

            'Now add the new entries
            For Each typBinLocPoison In typBinLocation.PoisonSchedules
                ' Each item's BinLocationID is overwritten on the caller's object so the inserted
                ' row points at this bin location whatever ID the item held before.
                typBinLocPoison.BinLocationID = typBinLocation.ID
                sQuery = GetSQL_Insert_WMS_BinLocationPoison(typBinLocPoison, typConnection)
                bSuccessful = typConnection.dbcConnector.ExecTransaction(sQuery)
                If Not bSuccessful Then
                    ' The first failed insert ends the loop, so later items are not inserted and
                    ' the method returns False.
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            bSuccessful = False
        End Try

        Return bSuccessful
    End Function

    ''' <summary>
    ''' Only BinLocationID and PoisonScheduleID are listed, both appended as numbers: BinLocationID
    ''' 12 with PoisonScheduleID 3 gives roughly INSERT INTO [WMS_BinLocationPoison] (
    ''' [BinLocationID], [PoisonScheduleID] ) VALUES ( 12, 3 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_BinLocationPoison(ByVal typWMS_BinLocationPoison As cls_WMS_BinLocationPoison, ByVal typConnection As IConnectionVars) As String
        Dim sQuery As String
        Dim typCurrentWMS_BinLocationPoison As cls_WMS_BinLocationPoison

        sQuery = ""

        Try

            typCurrentWMS_BinLocationPoison = typWMS_BinLocationPoison

            'Building of insert SQL query
            sQuery = " INSERT INTO [WMS_BinLocationPoison] "

            sQuery += " ( "

            sQuery += "  [BinLocationID]"
            sQuery += ", [PoisonScheduleID]"

            sQuery += " ) "
            sQuery += " VALUES "
            sQuery += " ( "

            sQuery += "  " & typCurrentWMS_BinLocationPoison.BinLocationID
            sQuery += ", " & typCurrentWMS_BinLocationPoison.PoisonScheduleID

            sQuery += " ) "

            typCurrentWMS_BinLocationPoison = Nothing

        Catch ex As Exception
            ' A caller that executes whatever string comes back then runs the LogCriticalError
            ' procedure instead of the insert.
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sQuery
    End Function

    ''' <summary>
    ''' Both data columns are rewritten on the one row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_BinLocationPoison(ByVal typWMS_BinLocationPoison As cls_WMS_BinLocationPoison, ByVal typConnection As IConnectionVars) As String
        Dim sQuery As String
        Dim typCurrentWMS_BinLocationPoison As cls_WMS_BinLocationPoison

        sQuery = ""

        Try

            typCurrentWMS_BinLocationPoison = typWMS_BinLocationPoison

            'Building of update SQL query
            sQuery = " UPDATE [WMS_BinLocationPoison] "
            sQuery += " SET "

            sQuery += " [BinLocationID]" & " = " & typCurrentWMS_BinLocationPoison.BinLocationID
            sQuery += ", [PoisonScheduleID]" & " = " & typCurrentWMS_BinLocationPoison.PoisonScheduleID

            sQuery += " WHERE "
            sQuery += " [ID] "
            sQuery += " = "
            ' An object with ID 7 ends the statement with WHERE [ID] = 7.
            sQuery &= typCurrentWMS_BinLocationPoison.ID

            typCurrentWMS_BinLocationPoison = Nothing

        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sQuery
    End Function

    Public Shared Function GetSQL_Delete_WMS_BinLocationPoison(ByVal typWMS_BinLocationPoison As cls_WMS_BinLocationPoison, ByVal typConnection As IConnectionVars) As String
        Dim sQuery As String

        Try
            'Build of delete SQL Query
            sQuery = " DELETE [WMS_BinLocationPoison] "
            sQuery += " WHERE "
            sQuery += " [ID] = " & typWMS_BinLocationPoison.ID

        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sQuery
    End Function

    ''' <summary>
    ''' sCondition is appended as is after the table name, so it must carry its own leading space
    ''' and WHERE, as in " WHERE [BinLocationID] = 5". Leaving it empty selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_BinLocationPoison(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sQuery As String

        Try
            sQuery = " SELECT "
            sQuery += "  [ID]"
            sQuery += ", [BinLocationID]"
            sQuery += ", [PoisonScheduleID]"
            sQuery += " FROM [WMS_BinLocationPoison] "
            sQuery += sCondition

        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sQuery
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" and passes it to the string overload. An ID with no row returns a
    ''' new, empty object.
    ''' </summary>
    Public Shared Function GetWMS_BinLocationPoison(ByVal lWMS_BinLocationPoisonID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_BinLocationPoison
        Dim typWMS_BinLocationPoison As New cls_WMS_BinLocationPoison

        Try
            typWMS_BinLocationPoison = GetWMS_BinLocationPoison(" WHERE [ID] = " & lWMS_BinLocationPoisonID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typWMS_BinLocationPoison
    End Function

    ''' <summary>
    ''' When several rows match only the first one returned by the query is used, and when none
    ''' match a new, empty object comes back.
    ''' </summary>
    Public Shared Function GetWMS_BinLocationPoison(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_BinLocationPoison
        Dim sSQL As String

        Try
            Dim lstObjects As List(Of cls_WMS_BinLocationPoison)

            sSQL = GetSQL_WMS_BinLocationPoison(typConnection, sSearchClause)
            lstObjects = Populate_WMS_BinLocationPoisonList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstObjects.Count > 0 Then
                Return lstObjects(0)
            Else
                Return New cls_WMS_BinLocationPoison
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Runs the same select and mapping as the single lookup but keeps every row. No match gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetWMS_BinLocationPoisonList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_BinLocationPoison)
        Dim lstObjects As New List(Of cls_WMS_BinLocationPoison)
        Dim sSQL As String

        Try
            sSQL = GetSQL_WMS_BinLocationPoison(typConnection, sSearchClause)
            lstObjects = Populate_WMS_BinLocationPoisonList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return lstObjects
    End Function

End Class
