' Reads, writes and maintains rows of the TMS_ManifestLine table, each mapped to a
' cls_TMS_ManifestLine object, through shared methods that take an IConnectionVars carrying both
' the database connector and the error handler. Each operation is split into a GetSQL_ method that
' only builds the statement text and a caller that hands that text to the connector, so builders
' can be reused to batch statements into one transaction. Read paths go GetSQL_TMS_ManifestLine,
' then the connector's GetDataSet, then a Populate method that copies columns into objects.
' Failures are reported to chlHandler.Err_Handler and turned into a default return value rather
' than thrown, and a builder that fails returns an EXEC LogCriticalError statement in place of its
' SQL.
Imports System.Web.HttpUtility
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Connector
Imports CentralHandlerLibrary
Imports Winsock
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities


''' <summary>
''' Stateless holder of shared methods; nothing is kept between calls, and every method gets its
''' connection and error handler from the typConnection argument.
''' </summary>
Public Class clsManifestLine

#Region "Populate Functions"
    ''' <summary>
    ''' Turns every row of the first table in the dataset into a cls_TMS_ManifestLine, in row order;
    ''' the column names read here must match those selected by GetSQL_TMS_ManifestLine.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestLineList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ManifestLine)
        Dim lstManifestLine As New List(Of cls_TMS_ManifestLine)
        Dim typTMS_ManifestLine As cls_TMS_ManifestLine
        Dim lRow As Long

        Try
            ' Three outcomes are handled: Error reports the connector's stored exception and
            ' leaves the list empty, False walks the rows, and True falls through the Select so an
            ' empty list is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'An Error Occurred in the Function - the error message is passed back and the calling object will handle it (raise it/report it), depending on if it wants to pass back to the interface or report locally
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

                Case TrueFalseErrorType.False
                    ' lRow runs from 0 to Rows.Count - 1, so a one-row table gives a single pass
                    ' with lRow = 0.
                    For lRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' A new object is created per row, so each list entry is independent and
                        ' later edits to one do not touch the others.
                        typTMS_ManifestLine = New cls_TMS_ManifestLine

                        ' Columns other than the two dates are assigned without a DBNull check, so
                        ' a NULL in any of them raises a conversion exception; the Catch then
                        ' stops the loop and the list returned holds only the rows mapped before
                        ' that one.
                        typTMS_ManifestLine.ID = dtsDataset.Tables(0).Rows(lRow).Item("ID")
                        typTMS_ManifestLine.ManifestID = dtsDataset.Tables(0).Rows(lRow).Item("ManifestID")
                        typTMS_ManifestLine.ConsignmentID = dtsDataset.Tables(0).Rows(lRow).Item("ConsignmentID")
                        typTMS_ManifestLine.CNItemLineID = dtsDataset.Tables(0).Rows(lRow).Item("CNItemLineID")
                        typTMS_ManifestLine.LineStatusID = dtsDataset.Tables(0).Rows(lRow).Item("LineStatusID")
                        typTMS_ManifestLine.OrderPosition = dtsDataset.Tables(0).Rows(lRow).Item("OrderPosition")
                        typTMS_ManifestLine.ManifestActivityID = dtsDataset.Tables(0).Rows(lRow).Item("ManifestActivityID")
                        typTMS_ManifestLine.LocalManifestCalculationMethodID = dtsDataset.Tables(0).Rows(lRow).Item("LocalManifestCalculationMethodID")
                        typTMS_ManifestLine.GPSStatusID = dtsDataset.Tables(0).Rows(lRow).Item("GPSStatusID")
                        typTMS_ManifestLine.ManifestType = dtsDataset.Tables(0).Rows(lRow).Item("ManifestType")
                        typTMS_ManifestLine.ManifestFleetID = dtsDataset.Tables(0).Rows(lRow).Item("ManifestFleetID")

                        ' ActualArrivalTime is copied only when the column holds a value; for a
                        ' NULL the property keeps whatever default the new object gives it.
                        If IsDBNull(dtsDataset.Tables(0).Rows(lRow).Item("ActualArrivalTime")) = False Then
                            typTMS_ManifestLine.ActualArrivalTime = dtsDataset.Tables(0).Rows(lRow).Item("ActualArrivalTime")
                        End If
                        typTMS_ManifestLine.PrevPlanningID = dtsDataset.Tables(0).Rows(lRow).Item("PrevPlanningID")
                        typTMS_ManifestLine.NextPlanningID = dtsDataset.Tables(0).Rows(lRow).Item("NextPlanningID")
                        ' Same NULL guard as ActualArrivalTime: a NULL LastMovementDate leaves the
                        ' property at its default instead of raising a conversion error.
                        If IsDBNull(dtsDataset.Tables(0).Rows(lRow).Item("LastMovementDate")) = False Then
                            typTMS_ManifestLine.LastMovementDate = dtsDataset.Tables(0).Rows(lRow).Item("LastMovementDate")
                        End If
                        typTMS_ManifestLine.TransportPackageID = dtsDataset.Tables(0).Rows(lRow).Item("TransportPackageID")
                        typTMS_ManifestLine.ScannedOntoManifestFlag = dtsDataset.Tables(0).Rows(lRow).Item("ScannedOntoManifestFlag")
                        typTMS_ManifestLine.ScannedIntoDepotFlag = dtsDataset.Tables(0).Rows(lRow).Item("ScannedIntoDepotFlag")
                        typTMS_ManifestLine.DestinationDepotID = dtsDataset.Tables(0).Rows(lRow).Item("DestinationDepotID")
                        ' Only fully mapped rows are added, because the Add runs after every
                        ' assignment for that row has succeeded.
                        lstManifestLine.Add(typTMS_ManifestLine)
                    Next
            End Select

        Catch ex As Exception
            ' Exceptions are reported here, not rethrown, so callers always get a list back,
            ' possibly empty or partial.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstManifestLine
    End Function

    ''' <summary>
    ''' Maps a single row, chosen by the optional lRow index (default 0, the first row), into one
    ''' cls_TMS_ManifestLine using the same column rules as Populate_TMS_ManifestLineList.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestLine(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestLine
        ' The object is created before the Try so that on an empty dataset, a connector error or
        ' an exception the caller still receives a non-null object holding default values.
        Dim typTMS_ManifestLine As New cls_TMS_ManifestLine

        Try

            ' On True (no rows) nothing is mapped and the default object is returned, which is how
            ' GetTMS_ManifestLine reports that no line matched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'An Error Occurred in the Function - the error message is passed back and the calling object will handle it (raise it/report it), depending on if it wants to pass back to the interface or report locally
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False
                    ' An lRow at or beyond the row count throws here; the Catch reports it and the
                    ' still-default object is returned.
                    typTMS_ManifestLine.ID = dtsDataset.Tables(0).Rows(lRow).Item("ID")
                    typTMS_ManifestLine.ManifestID = dtsDataset.Tables(0).Rows(lRow).Item("ManifestID")
                    typTMS_ManifestLine.ConsignmentID = dtsDataset.Tables(0).Rows(lRow).Item("ConsignmentID")
                    typTMS_ManifestLine.CNItemLineID = dtsDataset.Tables(0).Rows(lRow).Item("CNItemLineID")
                    typTMS_ManifestLine.LineStatusID = dtsDataset.Tables(0).Rows(lRow).Item("LineStatusID")
                    typTMS_ManifestLine.OrderPosition = dtsDataset.Tables(0).Rows(lRow).Item("OrderPosition")
                    typTMS_ManifestLine.ManifestActivityID = dtsDataset.Tables(0).Rows(lRow).Item("ManifestActivityID")
                    typTMS_ManifestLine.LocalManifestCalculationMethodID = dtsDataset.Tables(0).Rows(lRow).Item("LocalManifestCalculationMethodID")
                    typTMS_ManifestLine.GPSStatusID = dtsDataset.Tables(0).Rows(lRow).Item("GPSStatusID")
                    typTMS_ManifestLine.ManifestType = dtsDataset.Tables(0).Rows(lRow).Item("ManifestType")
                    typTMS_ManifestLine.ManifestFleetID = dtsDataset.Tables(0).Rows(lRow).Item("ManifestFleetID")
                    ' NULL arrival times are skipped, leaving the property at its default, exactly
                    ' as in the list version.
                    If IsDBNull(dtsDataset.Tables(0).Rows(lRow).Item("ActualArrivalTime")) = False Then
                        typTMS_ManifestLine.ActualArrivalTime = dtsDataset.Tables(0).Rows(lRow).Item("ActualArrivalTime")
                    End If
                    typTMS_ManifestLine.PrevPlanningID = dtsDataset.Tables(0).Rows(lRow).Item("PrevPlanningID")
                    typTMS_ManifestLine.NextPlanningID = dtsDataset.Tables(0).Rows(lRow).Item("NextPlanningID")
                    If IsDBNull(dtsDataset.Tables(0).Rows(lRow).Item("LastMovementDate")) = False Then
                        typTMS_ManifestLine.LastMovementDate = dtsDataset.Tables(0).Rows(lRow).Item("LastMovementDate")
                    End If
                    ' The last four columns are read without NULL checks, so they must be non-null
                    ' in the database for the mapping to finish.
                    typTMS_ManifestLine.TransportPackageID = dtsDataset.Tables(0).Rows(lRow).Item("TransportPackageID")
                    typTMS_ManifestLine.ScannedOntoManifestFlag = dtsDataset.Tables(0).Rows(lRow).Item("ScannedOntoManifestFlag")
                    typTMS_ManifestLine.ScannedIntoDepotFlag = dtsDataset.Tables(0).Rows(lRow).Item("ScannedIntoDepotFlag")
                    typTMS_ManifestLine.DestinationDepotID = dtsDataset.Tables(0).Rows(lRow).Item("DestinationDepotID")
            End Select

        Catch ex As Exception
            ' Reported, not rethrown; fields assigned before the failure stay set on the returned
            ' object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typTMS_ManifestLine
    End Function

#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Writes every field of the object back to the row whose ID equals the object's ID, by
    ''' building the statement with GetSQL_Update_TMS_ManifestLine and running it with ExecSQL.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, ByVal typConnection As IConnectionVars) As Boolean

        Dim bRes As Boolean = False
        Try

            Dim sSQL As String = ""
            ' If the builder failed it returns an EXEC LogCriticalError statement, and that
            ' statement is what gets executed on the next line.
            sSQL = GetSQL_Update_TMS_ManifestLine(typTMS_ManifestLine, typConnection)

            bRes = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A False from ExecSQL is reported using the connector's last stored exception; the
            ' False is still returned so the caller can react.
            If Not bRes Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRes
    End Function
#End Region

#Region "Insert Functions"
    ''' <summary>
    ''' Adds a new row built from the object's properties via GetSQL_Insert_TMS_ManifestLine; the
    ''' result reports only whether ExecSQL succeeded, and no new ID is read back onto the object.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRes As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ManifestLine(typTMS_ManifestLine, typConnection)

            bRes = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Same reporting pattern as the update: the connector's stored exception is passed to
            ' the handler and False is returned.
            If Not bRes Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Builds an INSERT for one manifest line; the object's ID is not part of the column list, so
    ''' the table has to supply the key itself.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_TMS_ManifestLine = ""
        Try

            With typTMS_ManifestLine
                ' The function name is used as the result variable and extended step by step, so
                ' whatever text was built when an exception occurs is replaced by the Catch.
                GetSQL_Insert_TMS_ManifestLine = " INSERT INTO [TMS_ManifestLine] "

                GetSQL_Insert_TMS_ManifestLine = GetSQL_Insert_TMS_ManifestLine & " ( "

                ' The column list and the VALUES list below are matched by position; adding,
                ' removing or reordering a column must be done in both places or values land in
                ' the wrong columns.
                GetSQL_Insert_TMS_ManifestLine = GetSQL_Insert_TMS_ManifestLine & _
                 "  [ManifestID] " & _
                 ", [ConsignmentID] " & _
                 ", [CNItemLineID] " & _
                 ", [LineStatusID] " & _
                 ", [OrderPosition] " & _
                 ", [ManifestActivityID] " & _
                 ", [LocalManifestCalculationMethodID] " & _
                 ", [GPSStatusID] " & _
                 ", [ManifestType] " & _
                 ", [ManifestFleetID] " & _
                 ", [ActualArrivalTime] " & _
                 ", [PrevPlanningID] " & _
                 ", [NextPlanningID] " & _
                 ", [LastMovementDate] " & _
                 ", [TransportPackageID] " & _
                 ", [ScannedOntoManifestFlag] " & _
                 ", [ScannedIntoDepotFlag] " & _
                 ", [DestinationDepotID] " & _
                 " ) "

                GetSQL_Insert_TMS_ManifestLine = GetSQL_Insert_TMS_ManifestLine & " VALUES "
                GetSQL_Insert_TMS_ManifestLine = GetSQL_Insert_TMS_ManifestLine & " ( "
                ' Numeric and flag properties are concatenated directly as SQL literals, so each
                ' must render as a plain number; only ActualArrivalTime goes through the
                ' connector's Date2SQL formatter.
                GetSQL_Insert_TMS_ManifestLine = GetSQL_Insert_TMS_ManifestLine & _
                  "  " & .ManifestID & _
                  ", " & .ConsignmentID & _
                  ", " & .CNItemLineID & _
                  ", " & .LineStatusID & _
                  ", " & .OrderPosition & _
                  ", " & .ManifestActivityID & _
                  ", " & .LocalManifestCalculationMethodID & _
                  ", " & .GPSStatusID & _
                  ", " & .ManifestType & _
                  ", " & .ManifestFleetID & _
                  ", " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime) & _
                  ", " & .PrevPlanningID & _
                  ", " & .NextPlanningID & _
                  ", GetDate() " & _
                  ", " & .TransportPackageID & _
                  ", " & .ScannedOntoManifestFlag & _
                  ", " & .ScannedIntoDepotFlag & _
                  ", " & .DestinationDepotID & _
                  " ) "

            End With

        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure, named after
            ' this method, instead of an INSERT, so executing the result logs the failure rather
            ' than writing a row.
            GetSQL_Insert_TMS_ManifestLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT that, for the given consignment, copies each of its existing
    ''' manifest lines once per item line (TMS_CNItemLine) belonging to the consignment's lines,
    ''' giving each copy that item line's ID.
    ''' </summary>
    Public Shared Function GetSQL_SplitInsertManifestLine(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_SplitInsertManifestLine = ""
        Try
            ' Only the first fourteen columns are listed, so TransportPackageID, both scan flags
            ' and DestinationDepotID on the new rows take whatever the table supplies when a
            ' column is omitted; the existing rows are not deleted or changed by this statement.
            GetSQL_SplitInsertManifestLine += "INSERT INTO TMS_ManifestLine"
            GetSQL_SplitInsertManifestLine += " ("
            GetSQL_SplitInsertManifestLine += "  [ManifestID] "
            GetSQL_SplitInsertManifestLine += ", [ConsignmentID] "
            GetSQL_SplitInsertManifestLine += ", [CNItemLineID] "
            GetSQL_SplitInsertManifestLine += ", [LineStatusID] "
            GetSQL_SplitInsertManifestLine += ", [OrderPosition] "
            GetSQL_SplitInsertManifestLine += ", [ManifestActivityID] "
            GetSQL_SplitInsertManifestLine += ", [LocalManifestCalculationMethodID] "
            GetSQL_SplitInsertManifestLine += ", [GPSStatusID] "
            GetSQL_SplitInsertManifestLine += ", [ManifestType] "
            GetSQL_SplitInsertManifestLine += ", [ManifestFleetID] "
            GetSQL_SplitInsertManifestLine += ", [ActualArrivalTime] "
            GetSQL_SplitInsertManifestLine += ", [PrevPlanningID] "
            GetSQL_SplitInsertManifestLine += ", [NextPlanningID] "
            GetSQL_SplitInsertManifestLine += ", [LastMovementDate] "
            GetSQL_SplitInsertManifestLine += " )  " & vbCrLf
            GetSQL_SplitInsertManifestLine += " SELECT "

            GetSQL_SplitInsertManifestLine += "  TMS_ManifestLine.[ManifestID] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[ConsignmentID] "
            ' Example: one existing manifest line and a consignment with two consignment lines of
            ' three item lines each gives six inserted rows, each carrying a different
            ' TMS_CNItemLine.ID.
            GetSQL_SplitInsertManifestLine += ", TMS_CNItemLine.ID AS [CNItemLineID] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[LineStatusID] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[OrderPosition] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[ManifestActivityID] "
            GetSQL_SplitInsertManifestLine += ", [LocalManifestCalculationMethodID] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[GPSStatusID] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[ManifestType] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[ManifestFleetID] "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[ActualArrivalTime] "
            ' Prev and Next planning IDs are remapped to the planning rows of the new item line;
            ' ISNULL turns a missing match from the LEFT JOIN into 0 rather than NULL.
            GetSQL_SplitInsertManifestLine += ", ISNULL([PrevPlanning].[ID],0) "
            GetSQL_SplitInsertManifestLine += ", ISNULL([NextPlanning].[ID],0) "
            GetSQL_SplitInsertManifestLine += ", TMS_ManifestLine.[LastMovementDate] "
            ' The two INNER JOINs are what multiply the rows: a manifest line whose consignment
            ' has no consignment lines or no item lines produces no copies at all.
            GetSQL_SplitInsertManifestLine += " FROM TMS_ManifestLine " & vbCrLf
            GetSQL_SplitInsertManifestLine += " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TMS_ManifestLine.ConsignmentID " & vbCrLf
            GetSQL_SplitInsertManifestLine += " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID " & vbCrLf
            'for move function
            GetSQL_SplitInsertManifestLine += " LEFT JOIN TMS_ConsignmentPlanning AS CurPrevPlanning ON CurPrevPlanning.ID = TMS_ManifestLine.PrevPlanningID "
            ' The planning row for the copy is found by taking the line's current planning row and
            ' looking for one with the same consignment, location reference and reference type but
            ' tied to the new item line; if several match, each combination yields its own
            ' inserted row.
            GetSQL_SplitInsertManifestLine += " LEFT JOIN TMS_ConsignmentPlanning AS PrevPlanning ON PrevPlanning.ConsignmentID = CurPrevPlanning.ConsignmentID "
            GetSQL_SplitInsertManifestLine += " AND PrevPlanning.LocationReferenceID = CurPrevPlanning.LocationReferenceID "
            GetSQL_SplitInsertManifestLine += " AND PrevPlanning.LocationReferenceTypeID = CurPrevPlanning.LocationReferenceTypeID "
            GetSQL_SplitInsertManifestLine += " AND PrevPlanning.CNItemLineID = TMS_CNItemLine.ID "
            GetSQL_SplitInsertManifestLine += " LEFT JOIN TMS_ConsignmentPlanning AS CurNextPlanning ON CurNextPlanning.ID = TMS_ManifestLine.NextPlanningID "
            GetSQL_SplitInsertManifestLine += " LEFT JOIN TMS_ConsignmentPlanning AS NextPlanning ON NextPlanning.ConsignmentID = CurNextPlanning.ConsignmentID "
            GetSQL_SplitInsertManifestLine += " AND NextPlanning.LocationReferenceID = CurNextPlanning.LocationReferenceID "
            GetSQL_SplitInsertManifestLine += " AND NextPlanning.LocationReferenceTypeID = CurNextPlanning.LocationReferenceTypeID "
            GetSQL_SplitInsertManifestLine += " AND NextPlanning.CNItemLineID = TMS_CNItemLine.ID "
            ' The consignment ID is concatenated as a number, so this filter covers every manifest
            ' line of that consignment, on any manifest.
            GetSQL_SplitInsertManifestLine += " WHERE TMS_ManifestLine.ConsignmentID = " & lConsignmentID & vbCrLf

        Catch ex As Exception
            ' As with the other builders, a failure yields the LogCriticalError call instead of
            ' the INSERT.
            GetSQL_SplitInsertManifestLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID from the object, keyed on the
    ''' object's ID, so an object read, changed and passed back replaces the whole row.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_TMS_ManifestLine = ""
        Try

            With typTMS_ManifestLine
                GetSQL_Update_TMS_ManifestLine = " UPDATE [TMS_ManifestLine] "
                GetSQL_Update_TMS_ManifestLine = GetSQL_Update_TMS_ManifestLine & " SET "

                ' Values are concatenated as literals in the same way as the insert; a field left
                ' at its default on the object overwrites the stored value with that default.
                GetSQL_Update_TMS_ManifestLine = GetSQL_Update_TMS_ManifestLine & _
                 "  [ManifestID] = " & .ManifestID & _
                 ", [ConsignmentID] = " & .ConsignmentID & _
                 ", [CNItemLineID] = " & .CNItemLineID & _
                 ", [LineStatusID] = " & .LineStatusID & _
                 ", [OrderPosition] = " & .OrderPosition & _
                 ", [ManifestActivityID] = " & .ManifestActivityID & _
                 ", [LocalManifestCalculationMethodID] = " & .LocalManifestCalculationMethodID & _
                 ", [GPSStatusID] = " & .GPSStatusID & _
                 ", [ManifestType] = " & .ManifestType & _
                 ", [ManifestFleetID] = " & .ManifestFleetID & _
                 ", [ActualArrivalTime] = " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime) & _
                 ", [PrevPlanningID] = " & .PrevPlanningID & _
                 ", [NextPlanningID] = " & .NextPlanningID & _
                 ", [LastMovementDate] = GetDate() " & _
                 ", [TransportPackageID] = " & .TransportPackageID & _
                 ", [ScannedOntoManifestFlag] = " & .ScannedOntoManifestFlag & _
                 ", [ScannedIntoDepotFlag] = " & .ScannedIntoDepotFlag & _
                 ", [DestinationDepotID] = " & .DestinationDepotID

                ' The WHERE clause matches one row by ID; an object whose ID is not in the table
                ' updates nothing, and ExecSQL's result alone decides what UpdateTMS_ManifestLine
                ' returns.
                GetSQL_Update_TMS_ManifestLine = GetSQL_Update_TMS_ManifestLine & " WHERE "
                GetSQL_Update_TMS_ManifestLine = GetSQL_Update_TMS_ManifestLine & _
                 " [ID] "
                GetSQL_Update_TMS_ManifestLine = GetSQL_Update_TMS_ManifestLine & " = "
                GetSQL_Update_TMS_ManifestLine = GetSQL_Update_TMS_ManifestLine & .ID
            End With

        Catch ex As Exception
            ' Replaced by the LogCriticalError call on failure, which UpdateTMS_ManifestLine then
            ' executes.
            GetSQL_Update_TMS_ManifestLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "Delete Functions"
    ''' <summary>
    ''' Builds a DELETE for the single row whose ID matches the object; only the ID property is
    ''' read, and nothing here executes the statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestLine(ByVal typTMS_ManifestLine As cls_TMS_ManifestLine, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_TMS_ManifestLine = ""
        Try
            GetSQL_Delete_TMS_ManifestLine = " DELETE [TMS_ManifestLine] "
            GetSQL_Delete_TMS_ManifestLine = GetSQL_Delete_TMS_ManifestLine & " WHERE "
            GetSQL_Delete_TMS_ManifestLine = GetSQL_Delete_TMS_ManifestLine & _
             " [ID] = " & typTMS_ManifestLine.ID

        Catch ex As Exception
            ' Failure gives the LogCriticalError call rather than the DELETE text.
            GetSQL_Delete_TMS_ManifestLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "Get Functions"
    ''' <summary>
    ''' Builds the base SELECT of all TMS_ManifestLine columns that both Populate methods expect,
    ''' then appends sCondition exactly as given.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestLine(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        GetSQL_TMS_ManifestLine = ""
        Try
            GetSQL_TMS_ManifestLine = " SELECT "
            ' This column list is the contract with the Populate methods, which read these columns
            ' by name; a column dropped here makes them throw for every row.
            GetSQL_TMS_ManifestLine = GetSQL_TMS_ManifestLine & _
             "  [ID] " & _
             ", [ManifestID] " & _
             ", [ConsignmentID] " & _
             ", [CNItemLineID] " & _
             ", [LineStatusID] " & _
             ", [OrderPosition] " & _
             ", [ManifestActivityID] " & _
             ", [LocalManifestCalculationMethodID] " & _
             ", [GPSStatusID] " & _
             ", [ManifestType] " & _
             ", [ManifestFleetID] " & _
             ", [ActualArrivalTime] " & _
             ", [PrevPlanningID] " & _
             ", [NextPlanningID] " & _
             ", [LastMovementDate] " & _
             ", [TransportPackageID] " & _
             ", [ScannedOntoManifestFlag] " & _
             ", [ScannedIntoDepotFlag] " & _
             ", [DestinationDepotID] " & _
             " FROM [TMS_ManifestLine] "

            ' sCondition is appended with no keyword added, so callers pass the whole tail
            ' themselves, for example " WHERE [ID] = 5", or an empty string to select every row.
            GetSQL_TMS_ManifestLine = GetSQL_TMS_ManifestLine & sCondition


        Catch ex As Exception
            ' On failure the LogCriticalError call is returned, and GetDataSet is then handed that
            ' call instead of a SELECT.
            GetSQL_TMS_ManifestLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Fetches one line by primary key by turning the ID into " WHERE [ID] = n" and delegating to
    ''' the String overload.
    ''' </summary>
    Public Shared Function GetTMS_ManifestLine(ByVal lTMS_ManifestLineID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ManifestLine
        Dim typTMS_ManifestLine As New cls_TMS_ManifestLine

        Try

            ' Overload resolution picks the String version because the argument is a concatenated
            ' String; for ID 42 the clause is " WHERE [ID] = 42".
            typTMS_ManifestLine = GetTMS_ManifestLine(" WHERE [ID] = " & lTMS_ManifestLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' If no row has that ID, the default object produced by Populate_TMS_ManifestLine is
        ' returned, so callers have to check its fields rather than test for Nothing.
        Return typTMS_ManifestLine
    End Function

    ''' <summary>
    ''' Returns the first row matching a caller-written clause (which must include its own WHERE);
    ''' when several rows match, only row 0 is mapped.
    ''' </summary>
    Public Shared Function GetTMS_ManifestLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ManifestLine
        Dim typTMS_ManifestLine As New cls_TMS_ManifestLine

        Try

            Dim sSQL As String
            sSQL = ""

            sSQL = GetSQL_TMS_ManifestLine(sSearchClause, typConnection)

            ' The connector's dataset goes straight into Populate_TMS_ManifestLine, which handles
            ' the empty and error cases.
            typTMS_ManifestLine = Populate_TMS_ManifestLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typTMS_ManifestLine
    End Function

    ''' <summary>
    ''' Same as the single-row fetch but maps every matching row through
    ''' Populate_TMS_ManifestLineList; sSearchClause is appended unchanged, so it may carry ORDER BY
    ''' as well as WHERE.
    ''' </summary>
    Public Shared Function GetTMS_ManifestLineList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ManifestLine)
        Dim lstManifestLine As New List(Of cls_TMS_ManifestLine)

        Try

            Dim sSQL As String
            sSQL = GetSQL_TMS_ManifestLine(sSearchClause, typConnection)
            lstManifestLine = Populate_TMS_ManifestLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstManifestLine
    End Function

    ''' <summary>
    ''' Returns the matching rows as a DataRow array rather than mapped objects; unlike the other
    ''' getters, sCondition is the bare condition because " WHERE " is added here.
    ''' </summary>
    Public Shared Function GetManifestLinesAsDataRows(sCondition As String, typConnection As IConnectionVars, Optional sOrderBy As String = "") As DataRow()
        Dim drManifestLines() As DataRow = {}

        Try
            Dim sSQL As String = ""
            ' The optional sOrderBy adds " ORDER BY " only when non-empty; for sCondition
            ' "ManifestID = 7" and sOrderBy "OrderPosition" the tail is " WHERE ManifestID = 7
            ' ORDER BY OrderPosition".
            sSQL = GetSQL_TMS_ManifestLine(" WHERE " & sCondition & If(sOrderBy <> "", " ORDER BY " & sOrderBy, ""), typConnection)

            Dim dt As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)
            ' A Nothing table or one with no columns is treated as a failed query and reported
            ' with the connector's stored exception, while an empty but well-formed table is not
            ' an error.
            If dt Is Nothing OrElse dt.Columns.Count = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                If dt.Rows.Count > 0 Then
                    ' The array is resized to the exact row count before CopyTo, because CopyTo
                    ' needs room from index 0 for every row; the rows stay attached to dt.
                    ReDim drManifestLines(dt.Rows.Count - 1)
                    dt.Rows.CopyTo(drManifestLines, 0)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Callers get a zero-length array, never Nothing, on failure or when nothing matched.
        Return drManifestLines
    End Function

    ''' <summary>
    ''' Returns manifest lines together with the related customer order ID and the order and
    ''' consignment delivery dates as a DataTable; sCondition gets " WHERE " in front and may use
    ''' the ML, C and CO aliases.
    ''' </summary>
    Public Shared Function GetManifestLinesJoinCustOrders(sCondition As String, typConnection As IConnectionVars) As DataTable
        Dim dt As New DataTable
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT "
            sSQL += "  ML.[ID] "
            sSQL += ", ML.[ManifestID] "
            sSQL += ", ML.[ConsignmentID] "
            sSQL += ", ML.[CNItemLineID] "
            sSQL += ", ML.[LineStatusID] "
            sSQL += ", ML.[OrderPosition] "
            sSQL += ", ML.[ManifestActivityID] "
            sSQL += ", ML.[LocalManifestCalculationMethodID] "
            sSQL += ", ML.[GPSStatusID] "
            sSQL += ", ML.[ManifestType] "
            sSQL += ", ML.[ManifestFleetID] "
            sSQL += ", ML.[ActualArrivalTime] "
            sSQL += ", ML.[PrevPlanningID] "
            sSQL += ", ML.[NextPlanningID] "
            sSQL += ", ML.[LastMovementDate] "
            ' Both joins are LEFT JOINs, so a line with no consignment or no customer order is
            ' still returned, with CustomerOrderID 0 and the missing delivery dates replaced by
            ' the server's current date.
            sSQL += ", ISNULL(CO.ID,0) AS CustomerOrderID "
            sSQL += ", ISNULL(CO.DeliveryDate,GETDATE()) AS CustomerOrderDeliveryDate "
            sSQL += ", ISNULL(C.DeliveryDate,GETDATE()) AS ConsignmentDeliveryDate "
            sSQL += " FROM [TMS_ManifestLine] ML "
            sSQL += " LEFT JOIN [TMS_Consignment] C ON C.ID = ML.ConsignmentID "
            ' The customer order join is on ConsignmentID, so a consignment with two customer
            ' orders returns each of its manifest lines twice, once per order.
            sSQL += " LEFT JOIN [CustomerOrder] CO ON CO.ConsignmentID = ML.ConsignmentID "
            ' Column names shared by the joined tables, such as ID, must be qualified with an
            ' alias in sCondition or SQL Server rejects them as ambiguous.
            sSQL += " WHERE " & sCondition

            ' dt is replaced by whatever the connector returns, so a failed query can leave
            ' Nothing as the return value even though a new table was created at the start.
            dt = typConnection.dbcConnector.GetDataTable(sSQL)
            If dt Is Nothing OrElse dt.Columns.Count = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return dt
    End Function
#End Region

    ''' <summary>
    ''' Moves the given manifest lines to the status looked up as TRACKING_STATUS 4, but only those
    ''' currently at one of the two statuses gathered below; lines in any other status are left
    ''' unchanged.
    ''' </summary>
    Public Shared Function SetLineToNotified(lstManifestLineID As List(Of Long), typConnection As IConnectionVars) As Boolean
        SetLineToNotified = False
        Try
            Dim lstCurrentLineStatus As New List(Of Long)
            ' Both allowed current statuses are read from parameter data through clsParamVar.GetID
            ' at run time instead of being fixed in code.
            Dim lCurLineStatus As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 1, ReturnTypes.NumField1) 'Changed to New status, since this can come from barcode driver or mobile scan, and that import line can only be Not Covered 2 or 3
            lstCurrentLineStatus.Add(lCurLineStatus)
            lCurLineStatus = clsParamVar.GetID(typConnection, "TRACKING_STATUS", 15)
            lstCurrentLineStatus.Add(lCurLineStatus)


            'does NOT check line not delivered
            Dim sSQL As String = ""
            sSQL = " UPDATE [TMS_ManifestLine] SET " & vbCrLf
            sSQL += "    [LineStatusID] = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 4, ReturnTypes.NumField1) & vbCrLf
            sSQL += " ,LastMovementDate = GetDate() " & vbCrLf
            sSQL += " WHERE " & vbCrLf
            ' The IDs are joined into a comma list, so the list [10, 11, 12] becomes "[ID]
            ' IN(10,11,12)".
            sSQL += "   [ID] IN(" & String.Join(Of Long)(",", lstManifestLineID) & ") " & vbCrLf
            ' This second filter is what keeps the update to lines still in the allowed statuses;
            ' lines already moved on are skipped without error.
            sSQL += " AND [LineStatusID] IN(" & String.Join(Of Long)(",", lstCurrentLineStatus) & ") " & vbCrLf

            ' The statement runs through clsCommonFunctions.CompleteTransaction, and its result is
            ' the return value; on an exception the initial False is returned.
            SetLineToNotified = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#Region "Update Line Manifest Fleet"
    ''' <summary>
    ''' Sets ManifestFleetID on one line, running the statement through the connector's
    ''' ExecTransaction directly and returning its result.
    ''' </summary>
    Public Shared Function UpdateManifestFleet(lManifestLineID As Long, lManifestFleetID As Long, typConnection As IConnectionVars) As Boolean
        Dim bRes As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL += " UPDATE [TMS_ManifestLine]" & vbCrLf
            sSQL += "   SET [ManifestFleetID] = " & lManifestFleetID & vbCrLf
            sSQL += " WHERE  [ID] = " & lManifestLineID & vbCrLf

            bRes = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRes
    End Function
#End Region

#Region "Update Local Manifest Calculation Method"
    ''' <summary>
    ''' Sets the same LocalManifestCalculationMethodID on several lines by concatenating one UPDATE
    ''' per ID, separated by line breaks, and running the whole batch through CompleteTransaction.
    ''' </summary>
    Public Shared Function UpdateLocalManifestCalculationMethod(lstManifestLineIDs As List(Of Long), lLocalManifestCalculationID As Long, typConnection As IConnectionVars) As Boolean
        Dim bRes As Boolean = False
        Try
            Dim sSQL As String = ""
            For Each lManifestLineID In lstManifestLineIDs
                ' For IDs 5 and 6 with method 2 the batch is two statements, "UPDATE
                ' TMS_ManifestLine SET LocalManifestCalculationMethodID = 2 WHERE ID = 5" then the
                ' same for ID 6.
                sSQL &= GetSQLUpdateLocalManifestCalculationMethod(lManifestLineID, lLocalManifestCalculationID, typConnection)
                sSQL &= vbCrLf
            Next
            ' An empty list leaves sSQL as an empty string, which is still passed to
            ' CompleteTransaction.
            bRes = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRes
    End Function
    ''' <summary>
    ''' Builds the single-line UPDATE used by UpdateLocalManifestCalculationMethod; the keywords and
    ''' values carry their own spaces so the concatenated text stays valid.
    ''' </summary>
    Public Shared Function GetSQLUpdateLocalManifestCalculationMethod(lManifestLineID As Long, lLocalManifestCalculationID As Long, typConnection As IConnectionVars) As String
        GetSQLUpdateLocalManifestCalculationMethod = ""
        Try
            GetSQLUpdateLocalManifestCalculationMethod = "UPDATE "
            GetSQLUpdateLocalManifestCalculationMethod &= " TMS_ManifestLine "
            GetSQLUpdateLocalManifestCalculationMethod &= "SET "
            GetSQLUpdateLocalManifestCalculationMethod &= " LocalManifestCalculationMethodID = " & lLocalManifestCalculationID
            GetSQLUpdateLocalManifestCalculationMethod &= " WHERE "
            GetSQLUpdateLocalManifestCalculationMethod &= " ID = " & lManifestLineID

        Catch ex As Exception
            ' If a builder fails, its slot in the batch holds the LogCriticalError call instead of
            ' an UPDATE.
            GetSQLUpdateLocalManifestCalculationMethod = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
#End Region

#Region "Move Consignment Or Activity Up Or Down"

    ''' <summary>
    ''' Returns only the ID column of every line on a manifest, sorted by the caller's order clause,
    ''' as a DataRow array.
    ''' </summary>
    Public Shared Function GetTrackingIDsForManifest(ByVal lManifestID As Long, sOrderByClause As String, ByVal typConnection As IConnectionVars) As DataRow()
        Dim drTrackingIDs() As DataRow
        ' ReDim to -1 makes a zero-length array, so the method returns an empty array rather than
        ' Nothing when the query yields no rows or fails.
        ReDim drTrackingIDs(-1)

        Try
            Dim sSQL As String
            sSQL = GetSQLTrackingIDsForManifest(lManifestID, sOrderByClause, typConnection)
            Dim dt As DataTable
            ' If GetDataTable returns Nothing, reading Rows throws; the Catch reports it and the
            ' empty array is returned.
            dt = typConnection.dbcConnector.GetDataTable(sSQL)
            'resize array and copy from datatable
            If dt.Rows.Count > 0 Then
                ReDim drTrackingIDs(dt.Rows.Count - 1)
                dt.Rows.CopyTo(drTrackingIDs, 0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return drTrackingIDs
    End Function

    ''' <summary>
    ''' Builds the ID query for GetTrackingIDsForManifest; " Order By " is always appended, so
    ''' sOrderByClause must not be empty or the statement ends in a bare ORDER BY.
    ''' </summary>
    Public Shared Function GetSQLTrackingIDsForManifest(ByVal lManifestID As Long, sOrderByClause As String, ByVal typConnection As IConnectionVars) As String
        GetSQLTrackingIDsForManifest = ""
        Try
            GetSQLTrackingIDsForManifest = "SELECT ID FROM TMS_ManifestLine "
            GetSQLTrackingIDsForManifest &= " WHERE ManifestID = " & lManifestID
            GetSQLTrackingIDsForManifest &= " Order By " & sOrderByClause
        Catch ex As Exception
            GetSQLTrackingIDsForManifest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Swaps one line with its neighbour in the manifest's order by running the two UPDATEs from
    ''' GetSQL_MoveConsignmentOrActivityOrder as one call to CompleteTransaction.
    ''' </summary>
    Public Shared Function MoveConsignmentOrActivityOrder(ByVal lTrackingID As Long, ByVal iUpOrDown As Integer, ByVal iOrderPosition As Long, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRes As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_MoveConsignmentOrActivityOrder(lTrackingID, iUpOrDown, iOrderPosition, lManifestID, typConnection)
            bRes = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' iUpOrDown is the step added to the moved line's OrderPosition, and iOrderPosition is the
    ''' moved line's current position as the caller knows it; the neighbour is located from these
    ''' arguments, not re-read from the table.
    ''' </summary>
    Public Shared Function GetSQL_MoveConsignmentOrActivityOrder(ByVal lManifestLineID As Long, ByVal iUpOrDown As Integer, ByVal iOrderPosition As Long, ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_MoveConsignmentOrActivityOrder = ""
        Try
            'Update manifest line order normally
            GetSQL_MoveConsignmentOrActivityOrder += "UPDATE "
            GetSQL_MoveConsignmentOrActivityOrder += "   TMS_ManifestLine "
            GetSQL_MoveConsignmentOrActivityOrder += "SET "
            ' Example: moving the line at position 3 with iUpOrDown = -1 sets it to 2.
            GetSQL_MoveConsignmentOrActivityOrder += "    OrderPosition = OrderPosition + " & iUpOrDown
            GetSQL_MoveConsignmentOrActivityOrder += " ,  LastMovementDate =  GetDate() "
            GetSQL_MoveConsignmentOrActivityOrder += " WHERE ID = " & lManifestLineID
            'Update next one the opposite way
            GetSQL_MoveConsignmentOrActivityOrder += " UPDATE "
            GetSQL_MoveConsignmentOrActivityOrder += "   TMS_ManifestLine "
            GetSQL_MoveConsignmentOrActivityOrder += "SET "
            ' The neighbour gets the opposite step; in the same example the line found at position
            ' 3 + -1 = 2 is moved by +1 to 3, completing the swap.
            GetSQL_MoveConsignmentOrActivityOrder += "   OrderPosition = OrderPosition + " & (iUpOrDown * -1)
            GetSQL_MoveConsignmentOrActivityOrder += " ,  LastMovementDate =  GetDate() "
            GetSQL_MoveConsignmentOrActivityOrder += " WHERE "
            ' Excluding the moved line's own ID is what makes the order of the two statements
            ' irrelevant: even after the first update sets it to the target position, the second
            ' cannot select it.
            GetSQL_MoveConsignmentOrActivityOrder += "   ID <> " & lManifestLineID
            GetSQL_MoveConsignmentOrActivityOrder += "   AND ManifestID = " & lManifestID
            ' If no other line sits at the target position, this statement changes nothing and
            ' only the moved line's position changes.
            GetSQL_MoveConsignmentOrActivityOrder += "   AND OrderPosition = " & (iOrderPosition + iUpOrDown)

        Catch ex As Exception
            GetSQL_MoveConsignmentOrActivityOrder = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "Update GPS Status"
    ''' <summary>
    ''' Records a GPS status and arrival time for one line; only these two columns change, and
    ''' LastMovementDate is left as it was.
    ''' </summary>
    Public Shared Function UpdateGPSStatus(ByVal lManifestLineID As Long, ByVal lGPSStatusID As Long, ByVal dteActualArrival As Date, ByVal typConnection As IConnectionVars) As Boolean
        UpdateGPSStatus = False
        Dim sSQL As String = ""
        Try

            sSQL = " UPDATE [TMS_ManifestLine] "
            sSQL = sSQL & " SET [GPSStatusID] = " & lGPSStatusID
            ' Any arrival date more than nine years before now is written as NULL; for example an
            ' unassigned Date parameter, which in VB is 1 January 0001, clears the column rather
            ' than storing that year.
            If dteActualArrival < Date.Now.AddYears(-9) Then
                sSQL &= ", ActualArrivalTime = NULL "
            Else
                sSQL &= ", ActualArrivalTime = " & typConnection.dbcConnector.Date2SQL(dteActualArrival)
            End If

            sSQL = sSQL & " WHERE  [ID] = " & lManifestLineID

            ' ExecSQL's result is the return value; unlike UpdateTMS_ManifestLine, a False here is
            ' not reported to the handler.
            UpdateGPSStatus = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            UpdateGPSStatus = False
        End Try
        Return UpdateGPSStatus
    End Function
#End Region

    ''' <summary>
    ''' Reports whether any manifest line exists for the consignment and, through the optional ByRef
    ''' lManifestID, which manifest one of them is on.
    ''' </summary>
    Public Shared Function IsConsignmentManifested(lConsignmentID As Long, typConnection As IConnectionVars, Optional ByRef lManifestID As Long = 0) As Boolean
        IsConsignmentManifested = False
        Try
            Dim sSQL As String = ""

            ' lManifestID is cleared before the query so a caller never sees a value left over
            ' from an earlier call when no line is found.
            lManifestID = 0
            ' TOP 1 without ORDER BY means that when the consignment is on several manifests,
            ' which ManifestID comes back is not fixed.
            sSQL = "SELECT TOP 1 ID, ManifestID FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' A query error is reported and answered as True, so callers act as though the
                    ' consignment is already manifested while lManifestID stays 0.
                    Return True
                Case TrueFalseErrorType.False
                    ' Column index 1 is ManifestID, the second column in the SELECT list above.
                    lManifestID = dtsDataset.Tables(0).Rows(0)(1)
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Reached only after an exception, which is again answered as True.
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the manifest has at least one line with the given status whose item
    ''' barcode has no entry in BarcodeScanLog for that same manifest.
    ''' </summary>
    Public Shared Function NotDeliveredNotScanned(lManifestID As Long, lLineStatusID As Long, typConnection As IConnectionVars) As Boolean
        NotDeliveredNotScanned = False
        Try
            Dim sSQL As String = ""
            sSQL += " SELECT TMS_ManifestLine.ID " & vbCrLf
            sSQL += " FROM TMS_ManifestLine " & vbCrLf
            sSQL += " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbCrLf
            ' The LEFT JOIN combined with the "BarcodeScanLog.ID IS NULL" filter keeps only the
            ' lines with no matching scan; a barcode scanned on a different manifest still counts
            ' as not scanned here.
            sSQL += " LEFT JOIN BarcodeScanLog ON BarcodeScanLog.Barcode = TMS_CNItemLine.Barcode " & vbCrLf
            sSQL += "           AND BarcodeScanLog.ManifestID = TMS_ManifestLine.ManifestID " & vbCrLf
            sSQL += " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            sSQL += " AND   TMS_ManifestLine.LineStatusID = " & lLineStatusID
            sSQL += " AND   BarcodeScanLog.ID IS NULL "

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' A query error is reported and answered as True, the same answer as finding
                    ' unscanned lines.
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Only reached after an exception, in which case the initial False is returned.
        Return NotDeliveredNotScanned
    End Function


    ''' <summary>
    ''' Returns the highest OrderPosition on a manifest, or 0 for a manifest with no lines, so
    ''' callers can place a new line after the last one.
    ''' </summary>
    Public Shared Function GetManifestLargestOrderPosition(lManifestID As Long, typConnection As IConnectionVars) As Integer
        ' 999 is the fallback returned when the dataset is empty or errored, or when an exception
        ' occurs, since none of those paths sets another value.
        GetManifestLargestOrderPosition = 999
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT MAX(OrderPosition) AS OrderPosition FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' MAX over no rows still yields one row holding NULL, so an empty manifest arrives
                ' in this branch with a DBNull value and becomes 0; a manifest whose lines have
                ' positions 1, 2 and 5 returns 5.
                Case TrueFalseErrorType.False
                    'This is a horrible fudge but needs do to, empty manifest condition indicates that the order position should be set to 0
                    If IsDBNull(dtsDataset.Tables(0).Rows(0).Item("OrderPosition")) Then
                        Return 0
                    Else
                        Return dtsDataset.Tables(0).Rows(0).Item("OrderPosition")
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Renumbers a manifest's lines to 1, 2, 3 and so on, in their current order, and returns False
    ''' if any line needed changing; manifest IDs of 0 or less are skipped and return True.
    ''' </summary>
    Public Shared Function UniqueOrderPosition(lManifestID As Long, typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = True

        'This copes with the problem we had yesterday, having same order position for consigns generated to same run by depot windows appl.
        'Another side effect is to put old manifests in pristine condition (they might have lots of action items from a previous times calcs)

        If lManifestID > 0 Then
            Try
                Dim sSQL As String = ""

                sSQL = "SELECT ID, OrderPosition FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
                ' Sorting by ID after OrderPosition settles ties, so lines sharing a position keep
                ' a fixed relative order, lowest ID first.
                sSQL &= " ORDER BY OrderPosition, ID "
                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                'Catch problem with no lines for this Manifest
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                    'Error
                    Return True
                End If
                ' An errored or empty result is treated as nothing to fix and returns True without
                ' reporting.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.True Then
                    Return True
                End If

                Dim iOrder As Integer = 0
                'This is grim but it is fudge to duck a strange case
                For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                    iOrder = iOrder + 1
                    ' Example: IDs 10, 11, 12 at positions 2, 2, 5 become 1, 2, 3, so all three
                    ' rows are updated and bOK ends False; positions already 1, 2, 3 give no
                    ' updates and True.
                    If drRow("OrderPosition") <> iOrder Then
                        bOK = False

                        sSQL = " UPDATE TMS_ManifestLine SET OrderPosition = " & iOrder
                        sSQL = sSQL & " WHERE TMS_ManifestLine.ID = " & drRow("ID")

                        ' Each change is its own ExecSQL call outside any transaction, and its
                        ' return value is not read, so the loop carries on whether or not each
                        ' update succeeded.
                        typConnection.dbcConnector.ExecSQL(sSQL)

                    End If
                Next
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            End Try

            ' After an exception the value of bOK at that moment is returned, so renumbering done
            ' before the failure stays in place.
            Return bOK
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Returns True when the consignment has at least one manifest line whose ManifestType is in
    ''' the given list, optionally limited to one item line.
    ''' </summary>
    Public Shared Function DoesManifestLineTypeExist(lConsignmentID As Long, lstManifestLineTypes As List(Of e_ManifestType), typConnection As IConnectionVars, Optional lCNItemLineID As Long = 0) As Boolean
        Try
            Dim bFirst As Boolean = True
            Dim sSQL As String = " SELECT TOP 1 ID FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID
            sSQL &= " AND ManifestType IN("
            For Each enuManifestLineType As e_ManifestType In lstManifestLineTypes
                If bFirst = False Then
                    sSQL &= ", "
                End If
                ' Each enum value is appended as its numeric value, so types with values 1 and 3
                ' produce "ManifestType IN(1, 3) "; bFirst puts the comma before every entry after
                ' the first.
                sSQL &= enuManifestLineType
                bFirst = False
            Next
            sSQL &= ") "
            ' The item line filter is added only for IDs above 0, so the default 0 checks every
            ' item line of the consignment.
            If lCNItemLineID > 0 Then
                sSQL &= " AND CNItemLineID = " & lCNItemLineID
            End If
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' Unlike IsConsignmentManifested, errors here are answered as False, meaning
                    ' no matching line was found.
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function
End Class
