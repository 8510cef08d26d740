' Builds and runs the SQL for two fleet tables: Fleet_ML, which holds a fleet's text per language,
' and TMS_FleetTracking, a history of where each fleet arrived (manifest, depot or
' sender/receiver, consignment or transport package). The GetSQL_ functions only assemble
' statement strings. Callers pass those strings to typConnection.dbcConnector and read the results
' back through Populate_TMS_FleetTracking. Fleet_ML writes are keyed by FleetID plus the
' connection's current language. The CreateLatest… functions add a tracking row only when it
' differs from that fleet's newest row, and every method reports errors through
' chlHandler.Err_Handler instead of throwing.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

''' <summary>
''' Shared helpers for Fleet_ML, where a fleet has one row per language holding its FleetNo,
''' AccessoryEquipment and EngineModelSeries text.
''' </summary>
Public Class clsFleet_ML
    ''' <summary>
    ''' Writes the fleet's ID into FleetID and the current language into LanguageID, so the new row
    ''' matches the pair IsExist_Fleet_ML looks up. Text columns go through Str2SQL, while the
    ''' numeric ID and language are concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Fleet_ML(ByVal typFleet_ML As cls_Fleet, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim typFleet As cls_Fleet = typFleet_ML

            sSQL = " INSERT INTO [Fleet_ML] "
            sSQL &= " ( "
            sSQL &= "  [FleetNo] "
            sSQL &= ", [AccessoryEquipment] "
            sSQL &= ", [EngineModelSeries] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [LanguageID] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= "  " & typConnection.dbcConnector.Str2SQL(typFleet.FleetNo)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typFleet.AccessoryEquipment)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typFleet.EngineModelSeries)
            sSQL &= ", " & typFleet.ID
            sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL &= " ) "

            ' Clears only the local alias; the caller's cls_Fleet keeps its values.
            typFleet = Nothing

        Catch ex As Exception
            ' On any failure the returned text becomes a call to LogCriticalError carrying this
            ' method's name, for example EXEC LogCriticalError 'GetSQL_Insert_Fleet_ML', so a
            ' caller that executes the result runs that procedure instead of an insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Changes the three text columns of the row matching the fleet and the current language; the
    ''' row's own ID column is not part of the key. If no such row exists the statement affects
    ''' nothing, which is why Update_Fleet_ML checks for existence first.
    ''' </summary>
    Public Shared Function GetSQL_Update_Fleet_ML(ByVal typFleet_ML As cls_Fleet, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typFleet As cls_Fleet = typFleet_ML

            sSQL = " UPDATE [Fleet_ML] "
            sSQL &= " SET "
            sSQL &= " [FleetNo] = " & typConnection.dbcConnector.Str2SQL(typFleet.FleetNo) & ", "
            sSQL &= " [AccessoryEquipment] = " & typConnection.dbcConnector.Str2SQL(typFleet.AccessoryEquipment) & ", "
            sSQL &= " [EngineModelSeries] = " & typConnection.dbcConnector.Str2SQL(typFleet.EngineModelSeries) & " "
            sSQL &= " WHERE "
            sSQL &= " [FleetID] = " & typFleet.ID
            sSQL &= " AND "
            sSQL &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            typFleet = Nothing

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended right after FROM [Fleet_ML], which already ends in a space, so it
    ''' must be a complete clause such as WHERE [FleetID] = 7, or empty to return every row.
    ''' </summary>
    Public Shared Function GetSQL_Fleet_ML(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [FleetNo] "
            sSQL &= ", [AccessoryEquipment] "
            sSQL &= ", [EngineModelSeries] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [Fleet_ML] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Saves the fleet's text for the current language as an upsert: IsExist_Fleet_ML chooses
    ''' between UPDATE and INSERT, and the statement then runs through ExecTransaction. Returns True
    ''' only when that execution succeeds. An error in the existence check comes back as False, so
    ''' it leads to an INSERT.
    ''' </summary>
    Public Shared Function Update_Fleet_ML(ByVal typFleet As cls_Fleet, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Example: saving fleet 12 in language 2 when a row exists gives an UPDATE ending
            ' WHERE [FleetID] = 12 AND [LanguageID] = 2; with no row it gives an INSERT whose last
            ' two values are 12 and 2.
            If IsExist_Fleet_ML(typFleet.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
                sSQL = GetSQL_Update_Fleet_ML(typFleet, typConnection)
            Else
                sSQL = GetSQL_Insert_Fleet_ML(typFleet, typConnection)
            End If
            If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
                bRetVal = True
            Else
                ' A failed ExecTransaction does not throw here; the connector's stored exception
                ' is fetched and reported, and False is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' DatasetIsEmpty answers whether the result has no rows, so its True maps to "does not exist"
    ''' and its False to "exists". An error, or any value outside the three handled cases, falls
    ''' through to the final Return False, which callers cannot tell apart from a missing row.
    ''' </summary>
    Public Shared Function IsExist_Fleet_ML(ByVal lFleetID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' Example: lFleetID 12 and iLanguageID 2 give the clause WHERE [FleetID] = 12 AND
            ' [LanguageID] = 2.
            sSQL = GetSQL_Fleet_ML(" WHERE [FleetID] = " & lFleetID & " AND [LanguageID] = " & iLanguageID, typConnection)
            Dim dtsTmp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True

                Case Else

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class

''' <summary>
''' Shared helpers for TMS_FleetTracking, where each row ties a fleet and an arrival date to a
''' manifest, depot, sender/receiver, consignment and transport package.
''' </summary>
Public Class clsTMS_FleetTracking
    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_TMS_FleetTracking. For an empty dataset or
    ''' a connector error, the blank object comes back unchanged, and callers such as
    ''' GetLatestTrackingRecordForFleet treat that as "no record". lRow is narrowed to Integer for
    ''' the row index.
    ''' </summary>
    Public Shared Function Populate_TMS_FleetTracking(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_FleetTracking
        Dim typTMS_FleetTracking As New cls_TMS_FleetTracking
        Try
            Dim eValue As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eValue
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typTMS_FleetTracking.ID = .Item("ID")
                        typTMS_FleetTracking.FleetID = .Item("FleetID")
                        typTMS_FleetTracking.DepotID = .Item("DepotID")
                        typTMS_FleetTracking.ManifestID = .Item("ManifestID")
                        ' ArrivedDate is the only column tested for DBNull; when it is null, the
                        ' property keeps whatever the new object started with.
                        If IsDBNull(.Item("ArrivedDate")) = False Then
                            typTMS_FleetTracking.ArrivedDate = .Item("ArrivedDate")
                        End If
                        typTMS_FleetTracking.SenderReceiverID = .Item("SenderReceiverID")
                        typTMS_FleetTracking.ConsignmentID = .Item("ConsignmentID")
                        typTMS_FleetTracking.TransportPackageID = .Item("TransportPackageID")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_FleetTracking
    End Function
    ''' <summary>
    ''' Executes the UPDATE from GetSQL_Update_TMS_FleetTracking, keyed on the record's ID, through
    ''' ExecSQL. When ExecSQL returns False, the connector's last exception is reported and False is
    ''' returned.
    ''' </summary>
    Public Shared Function UpdateTMS_FleetTracking(ByVal typTMS_FleetTracking As cls_TMS_FleetTracking, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_FleetTracking(typTMS_FleetTracking, typConnection)
            bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRetVal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' Follows the same pattern as UpdateTMS_FleetTracking but with the INSERT statement; both
    ''' CreateLatest… functions append history rows through this path.
    ''' </summary>
    Public Shared Function InsertTMS_FleetTracking(ByVal typTMS_FleetTracking As cls_TMS_FleetTracking, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_FleetTracking(typTMS_FleetTracking, typConnection)
            bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRetVal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' Builds an INSERT for every column except ID. Numeric links are concatenated as they are and
    ''' ArrivedDate goes through Date2SQL. Example: FleetID 3, DepotID 8, ManifestID 21,
    ''' SenderReceiverID 0, ConsignmentID 55 and TransportPackageID 0 give VALUES ( 3, 8, 21,
    ''' &lt;date&gt;, 0, 55, 0 ), so links left at 0 are written as 0, not NULL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_FleetTracking(ByVal typTMS_FleetTracking As cls_TMS_FleetTracking, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typTMS_FleetTracking_Temp As cls_TMS_FleetTracking = typTMS_FleetTracking

            sSQL = " INSERT INTO [TMS_FleetTracking] "
            sSQL &= " ( "
            sSQL &= "  [FleetID] "
            sSQL &= ", [DepotID] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [ArrivedDate] "
            sSQL &= ", [SenderReceiverID]"
            sSQL &= ", [ConsignmentID]"
            sSQL &= ", [TransportPackageID]"
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= "  " & typTMS_FleetTracking_Temp.FleetID
            sSQL &= ", " & typTMS_FleetTracking_Temp.DepotID
            sSQL &= ", " & typTMS_FleetTracking_Temp.ManifestID
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typTMS_FleetTracking_Temp.ArrivedDate)
            sSQL &= ", " & typTMS_FleetTracking_Temp.SenderReceiverID
            sSQL &= ",  " & typTMS_FleetTracking_Temp.ConsignmentID
            sSQL &= ", " & typTMS_FleetTracking_Temp.TransportPackageID
            sSQL &= " ) "

            typTMS_FleetTracking_Temp = Nothing

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites the columns listed in SET on the single row whose ID matches the record's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_FleetTracking(ByVal typTMS_FleetTracking As cls_TMS_FleetTracking, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typTMS_FleetTracking_Temp As cls_TMS_FleetTracking = typTMS_FleetTracking

            sSQL = " UPDATE [TMS_FleetTracking] "
            sSQL &= " SET "
            sSQL &= "  [FleetID] = " & typTMS_FleetTracking_Temp.FleetID
            sSQL &= ", [DepotID] = " & typTMS_FleetTracking_Temp.DepotID
            sSQL &= ", [ManifestID] = " & typTMS_FleetTracking_Temp.ManifestID
            sSQL &= ", [ArrivedDate] = " & typConnection.dbcConnector.Date2SQL(typTMS_FleetTracking_Temp.ArrivedDate)
            sSQL &= ", [SenderReceiverID] = " & typTMS_FleetTracking_Temp.SenderReceiverID
            sSQL &= ", [ConsignmentID] = " & typTMS_FleetTracking_Temp.ConsignmentID
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typTMS_FleetTracking_Temp.ID

            typTMS_FleetTracking_Temp = Nothing

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' DELETE without FROM is accepted by SQL Server; only the row with the record's ID is
    ''' targeted.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_FleetTracking(ByVal typTMS_FleetTracking As cls_TMS_FleetTracking, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [TMS_FleetTracking] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_FleetTracking.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition follows FROM [TMS_FleetTracking] directly and may carry both WHERE and ORDER BY;
    ''' bTop1 adds TOP 1 so only the first row in that order comes back. Example: bTop1 True with
    ''' WHERE [FleetID] = 3 ORDER BY [ID] DESC returns that fleet's highest-ID row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_FleetTracking(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal bTop1 As Boolean = False) As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            If bTop1 = True Then
                sSQL &= " TOP 1 "
            End If
            sSQL &= "  [ID] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [DepotID] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [ArrivedDate] "
            sSQL &= ", [SenderReceiverID]"
            sSQL &= ", [ConsignmentID]"
            sSQL &= ", [TransportPackageID]"
            sSQL &= " FROM [TMS_FleetTracking] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Records where each fleet carrying a consignment now is, writing at most one row per fleet
    ''' linked to it in TMS_ConsignmentFleet. Returns True unless an exception is raised; the
    ''' Boolean returned by each insert is not checked.
    ''' </summary>
    Public Shared Function CreateLatestTrackingRecordForFleet(ByVal typConnection As IConnectionVars, ByVal lConsignmentID As Long, dteArrivalDate As Date, ByVal lManifestID As Long, Optional lDepotID As Long = 0, Optional lSenderReceiverID As Long = 0) As Boolean
        Dim bSuccess = True
        Try
            Dim lstTMS_ConsignmentFleet As List(Of cls_TMS_ConsignmentFleet) = clsConsignmentFleet.GetTMS_ConsignmentFleetList($"WHERE ConsignmentID = {lConsignmentID}", typConnection)

            ' The location is derived only when the caller passes neither a depot nor a
            ' sender/receiver, that is, when both are 0.
            If lDepotID = 0 AndAlso lSenderReceiverID = 0 Then
                Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment($"WHERE ID = {lConsignmentID}", typConnection, True, False)
                Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest($"WHERE ID = {lManifestID}", typConnection, True)
                ' When the consignment is found and the manifest starts and ends at the same
                ' depot, the consignment's status decides. Collected, Returned or Delivered puts
                ' the fleet at the consignment's receiver; any other status puts it at the
                ' manifest's ToDepotID. A manifest between different depots, or a consignment with
                ' ID 0, also uses ToDepotID. Example: depots 5→5, status Delivered, ReceiverID 42
                ' gives SenderReceiverID 42 and DepotID 0, while depots 5→9 gives DepotID 9 and
                ' SenderReceiverID 0.
                If typConsignment.ID > 0 AndAlso typManifest.FromDepotID = typManifest.ToDepotID Then
                    ' PhysicalStatusID is first mapped to eConsignOperStatus through
                    ' clsConsignmentStatusVar, so the test compares enum members, not raw IDs.
                    Dim eStaus As eConsignOperStatus = clsConsignmentStatusVar.GetEnumValue(typConsignment.PhysicalStatusID, typConnection)
                    If eStaus = eConsignOperStatus.Collected OrElse eStaus = eConsignOperStatus.Returned OrElse eStaus = eConsignOperStatus.Delivered Then
                        lSenderReceiverID = typConsignment.ReceiverID
                    Else
                        lDepotID = typManifest.ToDepotID
                    End If
                Else
                    lDepotID = typManifest.ToDepotID
                End If

            End If

            ' With no linked fleets the loop is skipped, nothing is written, and True is still
            ' returned.
            If lstTMS_ConsignmentFleet.Any() Then
                For Each typConsignmentFleet As cls_TMS_ConsignmentFleet In lstTMS_ConsignmentFleet
                    Dim typFleetTracking_New As New cls_TMS_FleetTracking With {
                        .ConsignmentID = lConsignmentID,
                        .ArrivedDate = dteArrivalDate,
                        .FleetID = typConsignmentFleet.FleetID,
                        .ManifestID = lManifestID,
                        .DepotID = lDepotID,
                        .SenderReceiverID = lSenderReceiverID
                    }
                    ' Each candidate is inserted only when IsEqual returns False against that
                    ' fleet's highest-ID tracking row. A fleet with no history is compared against
                    ' a blank record.
                    Dim typFleetTracking_Latest As cls_TMS_FleetTracking = GetLatestTrackingRecordForFleet(typConsignmentFleet.FleetID, typConnection)
                    If Not typFleetTracking_New.IsEqual(typFleetTracking_Latest) Then
                        InsertTMS_FleetTracking(typFleetTracking_New, typConnection)
                    End If
                Next
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Does the same for a transport package: the package's own FleetID gets a new row at
    ''' lToDepotID unless that fleet's newest row is equal. A package with FleetID 0 writes nothing
    ''' and still returns True; False comes only from an exception.
    ''' </summary>
    Public Shared Function CreateLatestTrackingRecordForFleetFromPackage(ByVal typConnection As IConnectionVars, ByVal lTransportPackageID As Long, dteArrivalDate As Date, ByVal lManifestID As Long, lToDepotID As Long, Optional bFromDelivery As Boolean = False) As Boolean
        Try
            Dim typTranPack As cls_TMS_TransportPackage = clsTransportPackage.GetTMS_TransportPackage(lTransportPackageID, typConnection, True)
            ' Stays 0 unless bFromDelivery is set, so non-delivery rows carry only the depot.
            Dim lSenderReceiverID As Long
            If typTranPack.FleetID > 0 Then
                Dim sSQL As String
                ' For a delivery the depot is cleared and a consignment receiver becomes the
                ' location. TOP 1 without ORDER BY takes the receiver from one of the package's
                ' lines. A package with no lines makes Rows(0) throw, which is caught, so the
                ' function returns False.
                If bFromDelivery Then
                    lToDepotID = 0

                    sSQL = "SELECT TOP 1 TMS_Consignment.ReceiverID FROM TMS_TransportPackageLine "
                    sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_TransportPackageLine.ConsignmentID "
                    sSQL &= "WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID
                    lSenderReceiverID = typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows(0).Item("ReceiverID")
                End If

                Dim typFleetTracking_New As New cls_TMS_FleetTracking With
               {
                   .TransportPackageID = lTransportPackageID,
                   .ArrivedDate = dteArrivalDate,
                   .FleetID = typTranPack.FleetID,
                   .ManifestID = lManifestID,
                   .DepotID = lToDepotID,
                   .SenderReceiverID = lSenderReceiverID
               }


                Dim typLatestTrackingRecord As cls_TMS_FleetTracking = GetLatestTrackingRecordForFleet(typTranPack.FleetID, typConnection)
                If Not typFleetTracking_New.IsEqual(typLatestTrackingRecord) Then
                    InsertTMS_FleetTracking(typFleetTracking_New, typConnection)
                End If
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The fleet's row with the highest ID is taken as its latest. Populate_TMS_FleetTracking reads
    ''' columns by name, so the column order from SELECT * does not matter.
    ''' </summary>
    Public Shared Function GetSQLLatestTrackingRecordForFleet(lFleetID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT TOP 1  *  from TMS_FleetTracking Where FleetID = " & lFleetID & " order by id desc "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a blank cls_TMS_FleetTracking when the fleet has no tracking rows, because
    ''' Populate_TMS_FleetTracking leaves the new object untouched for an empty dataset.
    ''' </summary>
    Public Shared Function GetLatestTrackingRecordForFleet(ByVal lFleetID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_FleetTracking
        Dim typFleetTracking_New As New cls_TMS_FleetTracking
        Try
            Dim sSQL As String = ""

            sSQL = GetSQLLatestTrackingRecordForFleet(lFleetID, typConnection)
            typFleetTracking_New = Populate_TMS_FleetTracking(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFleetTracking_New
    End Function

    ''' <summary>
    ''' Looks up one row by its ID by delegating to the search-clause overload without TOP 1.
    ''' </summary>
    Public Shared Function GetTMS_FleetTracking(ByVal lTMS_FleetTrackingID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_FleetTracking
        Dim typTMS_FleetTracking As New cls_TMS_FleetTracking
        Try
            typTMS_FleetTracking = GetTMS_FleetTracking(" WHERE [ID] = " & lTMS_FleetTrackingID, typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_FleetTracking
    End Function
    ''' <summary>
    ''' Only the first returned row is used, since Populate_TMS_FleetTracking is called with its
    ''' default lRow of 0; bTop1 only limits how many rows the database sends back.
    ''' </summary>
    Public Shared Function GetTMS_FleetTracking(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bTop1 As Boolean = False) As cls_TMS_FleetTracking
        Dim typTMS_FleetTracking As New cls_TMS_FleetTracking
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_FleetTracking(sSearchClause, typConnection, bTop1)
            typTMS_FleetTracking = Populate_TMS_FleetTracking(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_FleetTracking
    End Function
End Class
