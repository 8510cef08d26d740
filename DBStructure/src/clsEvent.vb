' Reads, writes and creates rows of the Event table through the connector and handler carried by
' the IConnectionVars argument, and maps event-type enums to and from the email/export enum. Each
' creator method first checks the ENABLE_EVENTS client preference, builds an event through
' GetNewEvent, fills in the order, consignment and manifest columns, and passes it to InsertEvent.
' InsertEvent runs the batch from GetSQL_Insert_Event, which inserts only when no row with the
' same type and key columns exists. The manifest methods query manifest and package lines and
' create one consignment event per returned row, all sharing one group Guid. A write opens and
' commits its own transaction unless bWithinTransaction is True, in which case the caller owns the
' open transaction.
Imports LANTAVIA.Enums
Imports CommonLibrary.clsGeneralDatabase
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralhandlerLibrary
Imports ManageParameters

''' <summary>
''' Every member is Shared and the class keeps no fields, so each call works only on the connection
''' object and the values passed in.
''' </summary>
Public Class clsEvent

    ''' <summary>
    ''' Maps the first table of a query result to events, using the tri-state DatasetIsEmpty: Error_
    ''' reports the connector's stored error, True_ (no rows) leaves the list empty, and False_ maps
    ''' each row. The list is created up front and always returned, so callers get an empty list
    ''' rather than Nothing. Columns other than EventDate and EventGroupGuid are assigned without a
    ''' DBNull check and must be non-null. A NULL there raises an exception, which is caught below,
    ''' and the list then holds only the rows mapped before it.
    ''' </summary>
    Public Shared Function Populate_EventList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_Event)

        Dim lstList As New List(Of cls_Event)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False_
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typEvent As New cls_Event
                        typEvent.ID = drwRow("ID")
                        ' A NULL date leaves EventDate at the default of the new cls_Event instead
                        ' of failing the row.
                        If Not IsDBNull(drwRow("EventDate")) Then
                            typEvent.EventDate = CDate(drwRow("EventDate"))
                        End If
                        typEvent.EventTypeID = drwRow("EventTypeID")
                        typEvent.ReferenceTypeID = drwRow("ReferenceTypeID")
                        typEvent.ReferenceID = drwRow("ReferenceID")
                        typEvent.ReferenceID2 = drwRow("ReferenceID2")
                        typEvent.ManifestID = drwRow("ManifestID")
                        typEvent.ConsignmentID = drwRow("ConsignmentID")
                        typEvent.CNItemLineID = drwRow("CNItemLineID")
                        typEvent.StockOrderID = drwRow("StockOrderID")
                        typEvent.CustomerOrderID = drwRow("CustomerOrderID")
                        typEvent.ReportingDelaySeconds = drwRow("ReportingDelaySeconds")
                        typEvent.NotificationEnabled = drwRow("NotificationEnabled")
                        typEvent.EventProcessed = drwRow("EventProcessed")
                        typEvent.UserID = drwRow("UserID")
                        ' A NULL group Guid likewise leaves the property at its default.
                        If Not IsDBNull(drwRow("EventGroupGuid")) Then
                            typEvent.EventGroupGuid = drwRow("EventGroupGuid")
                        End If
                        lstList.Add(typEvent)
                        drwRow = Nothing
                    Next
                ' An empty result is not an error; the empty list is returned as it is.
                Case TrueFalseErrorType.True_

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstList

    End Function
    ''' <summary>
    ''' Overwrites the stored row whose ID matches the event, using GetSQL_Update_Event. When
    ''' bWithinTransaction is False, the method begins, commits or rolls back its own transaction.
    ''' When it is True, the caller must already have begun one, and the caller alone decides on
    ''' commit or rollback; this method then only executes the statement and reports.
    ''' </summary>
    Public Shared Function UpdateEvent(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False
        Try

            If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()

            Dim strSQL As String = GetSQL_Update_Event(typEvent, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The commit result replaces bSuccess, so a failed commit falls into the
            ' rollback-and-report block below just like a failed statement.
            If bSuccess And Not bWithinTransaction Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then
                ' The method rolls back only a transaction it began itself; a caller's transaction
                ' is left open for the caller to end.
                If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' The same ownership rule holds when an exception is thrown after BeginTransaction.
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Inserts the event through the conditional batch from GetSQL_Insert_Event, following the same
    ''' transaction ownership rule as UpdateEvent. Because that batch skips the insert when a
    ''' matching row exists, a duplicate event is not written twice.
    ''' </summary>
    Public Shared Function InsertEvent(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False
        Try

            ' The SQL is built before any transaction is opened. If building throws,
            ' GetSQL_Insert_Event returns its EXEC LogCriticalError statement, and that statement
            ' is what gets executed here.
            Dim strSQL As String = GetSQL_Insert_Event(typEvent, typConnection)

            If bWithinTransaction Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                typConnection.dbcConnector.BeginTransaction()
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' Commit is attempted only after the statement succeeded; its result decides
                ' whether the rollback below runs.
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bSuccess Then
                If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it has been reported, so a later
                ' GetErrorException on the same shared connector does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Insert-or-update keyed on the event's ID. The stored row is looked up by ID, and a lookup
    ''' that comes back with ID 0 leads to an insert, otherwise to an update. For example, a new
    ''' event with ID 0 queries WHERE [ID] = 0, finds nothing, receives a fresh cls_Event and is
    ''' inserted. The transaction flag is passed through unchanged to whichever write runs.
    ''' </summary>
    Public Shared Function SaveEvent(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False
        Try

            If GetEvent(typEvent.ID, typConnection).ID = 0 Then
                bSuccess = InsertEvent(typEvent, typConnection, bWithinTransaction)
            Else
                bSuccess = UpdateEvent(typEvent, typConnection, bWithinTransaction)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

#Region "Event Creators"

    ''' <summary>
    ''' Builds an unsaved event with the fields every creator shares: the current time, the type and
    ''' reference-type IDs, the reference ID, the user, the notification flag and the reporting
    ''' delay. The stored EventTypeID and ReferenceTypeID are not the enum values themselves. They
    ''' are IDs returned by clsParamVar.GetID for the enum value within the EVENTTYPE and
    ''' REFERENCE_TYPE parameter groups. ManifestID, ConsignmentID and the other key columns stay at
    ''' their defaults for the caller to fill.
    ''' </summary>
    Private Shared Function GetNewEvent(ByVal eventType As eEventType,
                                        ByVal lReferenceID As Long,
                                        ByVal eRefType As ReferenceType,
                                        ByVal typConnection As IConnectionVars) As cls_Event

        Dim typEvent As New cls_Event
        ' Date.Now is the local clock of the machine running this code, not the database server's
        ' time.
        typEvent.EventDate = Date.Now

        Dim lEventTypeID As Long = clsParamVar.GetID(typConnection, "EVENTTYPE", eventType, ReturnTypes.NumField1, False)
        typEvent.EventTypeID = lEventTypeID
        typEvent.ReferenceID = lReferenceID
        Dim lReferenceType As Long = clsParamVar.GetID(typConnection, "REFERENCE_TYPE", eRefType, ReturnTypes.NumField1, False)
        typEvent.ReferenceTypeID = lReferenceType
        typEvent.UserID = typConnection.chlHandler.UserID

        'Get Notification Settings
        Dim bCreateNotification As Boolean = (clsClientPreferences.GetClientPrefYesNo("CREATE_NOTIFICATIONS", typConnection, YesNoType.No) = YesNoType.Yes)
        ' Both preferences default to No when not set, so notifications are off unless both are
        ' explicitly Yes.
        Dim bProcNotification As Boolean = (clsClientPreferences.GetClientPrefYesNo("PROCESS_NOTIFICATIONS", typConnection, YesNoType.No) = YesNoType.Yes)
        ' In VB, CInt(True) is -1 and CInt(False) is 0, so NotificationEnabled is stored as -1
        ' when both preferences are Yes and 0 otherwise.
        typEvent.NotificationEnabled = CInt(bCreateNotification AndAlso bProcNotification)

        'Set Event Param and get Delay Param
        Dim decDelay As Decimal = clsParamVar.GetNumericValue(typConnection, "EVENTTYPE", ReturnTypes.NumField1, eventType, ReturnTypes.NumField3, False, False)
        ' Convert.ToInt64 rounds a Decimal to the nearest whole number, with halves going to the
        ' even neighbour: 2.4 gives 2, 2.5 gives 2 and 3.5 gives 4.
        typEvent.ReportingDelaySeconds = Convert.ToInt64(decDelay)

        Return typEvent

    End Function
    ''' <summary>
    ''' Creates one consignment event for each line of a transport package, reading ConsignmentID
    ''' and CNItemLineID from TMS_TransportPackageLine. The result is True only when the package has
    ''' lines and every insert succeeded. An empty package or a query error returns False, while
    ''' disabled events return True.
    ''' </summary>
    Public Shared Function CreateTransportPackageConsignmentEvents(ByVal eventType As eEventType,
    ByVal lTransportPackageID As Long,
    ByVal lManifestID As Long,
    ByVal typConnection As IConnectionVars,
    Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        ' With events disabled, nothing is written and True is returned, so callers treat "not
        ' recorded" as success.
        If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then
            Return True
        End If

        Dim bSuccess As Boolean = False
        Try

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.AppendLine("SELECT TMS_TransportPackageLine.ConsignmentID, TMS_TransportPackageLine.CNItemLineID")
            sbSQL.AppendLine("FROM TMS_TransportPackageLine ")
            ' The package ID is a Long concatenated into the text, so it appears as a plain number
            ' in the WHERE clause.
            sbSQL.AppendLine("WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)
            Dim lConsignmentID As Long
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False_
                    bSuccess = True
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        ' A new Guid is made per row, so events from one package do not share a
                        ' group Guid. The manifest methods below, in contrast, give one Guid to
                        ' all rows.
                        Dim eventGuid As Guid = Guid.NewGuid
                        lConsignmentID = drwRow("ConsignmentID")
                        Dim lCNItemLineID As Long = drwRow("CNItemLineID")

                        ' A failed insert does not stop the loop; later lines are still written
                        ' and only the final result becomes False. Outside a caller's transaction,
                        ' each insert commits on its own, so earlier rows stay written.
                        If Not CreateConsignmentEvent(eventType, lConsignmentID, lCNItemLineID, lManifestID, eventGuid, typConnection, bWithinTransaction) Then bSuccess = False
                    Next
                Case TrueFalseErrorType.True_
                    'Nothing found
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Creates one event whose reference is the consignment itself: ReferenceID and ConsignmentID
    ''' both hold lConsignmentID. The item line, manifest, group Guid and the optional second
    ''' reference and stock order are stored as given. ReferenceID2, StockOrderID and the key
    ''' columns left at their defaults all take part in the insert's duplicate check. Two calls that
    ''' differ only in lStockOrderID therefore produce two rows.
    ''' </summary>
    Public Shared Function CreateConsignmentEvent(ByVal eventType As eEventType,
                                                  ByVal lConsignmentID As Long,
                                                  ByVal lCNItemLineID As Long,
                                                  ByVal lManifestID As Long,
                                                  ByVal eventGuid As Guid,
                                                  ByVal typConnection As IConnectionVars,
                                                  Optional ByVal bWithinTransaction As Boolean = False,
                                                  Optional ByVal lReferenceID2 As Long = 0,
                                                  Optional ByVal lStockOrderID As Long = 0) As Boolean
        ' Each public creator repeats this preference check itself, so it can be called directly
        ' without the caller checking first.
        If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then
            Return True
        End If

        Dim bSuccess As Boolean = False
        Try

            Dim typEvent As cls_Event = GetNewEvent(eventType, lConsignmentID, ReferenceType.Consignment, typConnection)

            typEvent.EventGroupGuid = eventGuid
            typEvent.ReferenceID2 = lReferenceID2
            typEvent.ConsignmentID = lConsignmentID
            typEvent.CNItemLineID = lCNItemLineID
            typEvent.ManifestID = lManifestID
            typEvent.StockOrderID = lStockOrderID

            ' The insert's result is the method's result; exceptions raised while building the
            ' event leave it False.
            bSuccess = InsertEvent(typEvent, typConnection, bWithinTransaction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Creates one event referencing a customer order, with the order ID in both ReferenceID and
    ''' CustomerOrderID. ManifestID, CNItemLineID and StockOrderID stay at the defaults set by
    ''' GetNewEvent and cls_Event. lConsignmentID defaults to 0 when the order is not tied to a
    ''' consignment.
    ''' </summary>
    Public Shared Function CreateCustomerOrderEvent(ByVal eventType As eEventType,
                                                    ByVal lCustomerOrderID As Long,
                                                    ByVal eventGuid As Guid,
                                                    ByVal typConnection As IConnectionVars,
                                                    Optional ByVal bWithinTransaction As Boolean = False,
                                                    Optional ByVal lReferenceID2 As Long = 0,
                                                    Optional ByVal lConsignmentID As Long = 0) As Boolean

        If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then
            Return True
        End If

        Dim bSuccess As Boolean = False
        Try

            Dim typEvent As cls_Event = GetNewEvent(eventType, lCustomerOrderID, ReferenceType.CustomerOrder, typConnection)

            typEvent.EventGroupGuid = eventGuid
            typEvent.ReferenceID2 = lReferenceID2
            typEvent.CustomerOrderID = lCustomerOrderID
            typEvent.ConsignmentID = lConsignmentID
            bSuccess = InsertEvent(typEvent, typConnection, bWithinTransaction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Creates one event referencing a stock order, with the order ID in both ReferenceID and
    ''' StockOrderID and an optional consignment link. It follows the same preference check,
    ''' transaction flag and result rules as the other creators.
    ''' </summary>
    Public Shared Function CreateStockOrderEvent(ByVal eventType As eEventType,
                                                 ByVal lStockOrderID As Long,
                                                 ByVal eventGuid As Guid,
                                                 ByVal typConnection As IConnectionVars,
                                                 Optional ByVal bWithinTransaction As Boolean = False,
                                                 Optional ByVal lReferenceID2 As Long = 0,
                                                 Optional ByVal lConsignmentID As Long = 0) As Boolean

        If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then
            Return True
        End If

        Dim bSuccess As Boolean = False
        Try

            Dim typEvent As cls_Event = GetNewEvent(eventType, lStockOrderID, ReferenceType.StockOrder, typConnection)

            typEvent.EventGroupGuid = eventGuid
            typEvent.ReferenceID2 = lReferenceID2
            typEvent.StockOrderID = lStockOrderID
            typEvent.ConsignmentID = lConsignmentID

            bSuccess = InsertEvent(typEvent, typConnection, bWithinTransaction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' Creates one event referencing a putaway. The putaway ID goes only into ReferenceID, and no
    ''' dedicated column is set. This method takes the concrete clsConnectionVars rather than the
    ''' IConnectionVars interface, so it accepts only that type.
    ''' </summary>
    Public Shared Function CreatePutawayEvent(ByVal eventType As eEventType,
                                              ByVal lPutawayID As Long,
                                              ByVal eventGuid As Guid,
                                              ByVal typConnection As clsConnectionVars,
                                              Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then
            Return True
        End If

        Dim bSuccess As Boolean = False

        Try

            Dim typEvent As cls_Event = GetNewEvent(eventType, lPutawayID, ReferenceType.Putaway, typConnection)
            typEvent.EventGroupGuid = eventGuid
            bSuccess = InsertEvent(typEvent, typConnection, bWithinTransaction)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' Returns a T-SQL batch of the form IF NOT EXISTS (...) BEGIN INSERT ... END. The existence
    ''' test compares the type, the reference type and all eight ID columns, but not the date, user,
    ''' delay, flags or Guid. A second InTransit event for the same consignment, line and manifest
    ''' is therefore silently not written. The ID column is not in the insert list. Numeric fields
    ''' are concatenated directly, and only the date and the Guid pass through the connector's
    ''' literal helpers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Event(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typEvent

                strSQL &= String.Format(" IF NOT EXISTS(SELECT ID FROM Event WHERE EventTypeID = {0} AND ReferenceTypeID = {1} ", typEvent.EventTypeID, typEvent.ReferenceTypeID)
                strSQL &= String.Format(" AND ReferenceID = {0} AND ReferenceID2 = {1} AND ManifestID = {2} ", typEvent.ReferenceID, typEvent.ReferenceID2, typEvent.ManifestID)
                strSQL &= String.Format(" AND ConsignmentID = {0} AND CNItemLineID = {1} AND StockOrderID = {2} ", typEvent.ConsignmentID, typEvent.CNItemLineID, typEvent.StockOrderID)
                strSQL &= String.Format(" AND CustomerOrderID = {0}) ", typEvent.CustomerOrderID) & vbCrLf

                strSQL &= " BEGIN" & vbCrLf

                strSQL &= " INSERT INTO [Event] "
                strSQL &= " ( "
                strSQL &= "  [EventDate] "
                strSQL &= ", [EventTypeID] "
                strSQL &= ", [ReferenceTypeID] "
                strSQL &= ", [ReferenceID] "
                strSQL &= ", [ReferenceID2] "
                strSQL &= ", [ManifestID] "
                strSQL &= ", [ConsignmentID] "
                strSQL &= ", [CNItemLineID] "
                strSQL &= ", [StockOrderID] "
                strSQL &= ", [CustomerOrderID] "
                strSQL &= ", [ReportingDelaySeconds] "
                strSQL &= ", [NotificationEnabled] "
                strSQL &= ", [EventProcessed] "
                strSQL &= ", [UserID] "
                strSQL &= ", [EventGroupGuid] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "

                ' Date2SQL turns the date into a SQL literal; the numeric columns that follow need
                ' no quoting.
                strSQL &= "  " & typConnection.dbcConnector.Date2SQL(.EventDate)
                strSQL &= ", " & .EventTypeID
                strSQL &= ", " & .ReferenceTypeID
                strSQL &= ", " & .ReferenceID
                strSQL &= ", " & .ReferenceID2
                strSQL &= ", " & .ManifestID
                strSQL &= ", " & .ConsignmentID
                strSQL &= ", " & .CNItemLineID
                strSQL &= ", " & .StockOrderID
                strSQL &= ", " & .CustomerOrderID
                strSQL &= ", " & .ReportingDelaySeconds
                strSQL &= ", " & .NotificationEnabled
                strSQL &= ", " & .EventProcessed
                strSQL &= ", " & .UserID
                ' The Guid is written as its text form, quoted by Str2SQL.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EventGroupGuid.ToString)

                strSQL &= " ) " & vbCrLf

                strSQL &= " END " & vbCrLf

            End With

        Catch ex As Exception
            ' On failure the caller receives an EXEC LogCriticalError call naming this method
            ' instead of an insert. InsertEvent executes whatever comes back.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function
    ''' <summary>
    ''' Returns an UPDATE that sets every column from the object, matched on ID. Any property left
    ''' at its default on the passed event overwrites the stored value. Callers should therefore
    ''' load the event with GetEvent and change it before saving, rather than building a partial
    ''' object.
    ''' </summary>
    Public Shared Function GetSQL_Update_Event(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""
        Try

            With typEvent

                strSQL = " UPDATE [Event] "
                strSQL &= " SET "
                strSQL &= " [EventDate] = " & typConnection.dbcConnector.Date2SQL(.EventDate)
                strSQL &= ", [EventTypeID] = " & .EventTypeID
                strSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
                strSQL &= ", [ReferenceID] = " & .ReferenceID
                strSQL &= ", [ReferenceID2] = " & .ReferenceID2
                strSQL &= ", [ManifestID] = " & .ManifestID
                strSQL &= ", [ConsignmentID] = " & .ConsignmentID
                strSQL &= ", [CNItemLineID] = " & .CNItemLineID
                strSQL &= ", [StockOrderID] = " & .StockOrderID
                strSQL &= ", [CustomerOrderID] = " & .CustomerOrderID
                strSQL &= ", [ReportingDelaySeconds] = " & .ReportingDelaySeconds
                strSQL &= ", [NotificationEnabled] = " & .NotificationEnabled
                strSQL &= ", [EventProcessed] = " & .EventProcessed
                strSQL &= ", [UserID] = " & .UserID
                strSQL &= ", [EventGroupGuid] = " & typConnection.dbcConnector.Str2SQL(.EventGroupGuid.ToString)

                strSQL &= " WHERE "
                strSQL &= " [ID] = " & .ID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function
    ''' <summary>
    ''' Builds a DELETE matched only on the event's ID and returns it for the caller to execute; no
    ''' transaction is involved at this point.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Event(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String
        Try
            strSQL = " DELETE [Event] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typEvent.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function
    ''' <summary>
    ''' Builds a SELECT of every Event column, with names matching those that Populate_EventList
    ''' reads. sCondition is appended directly after FROM [Event], so it must start with a space,
    ''' for example " WHERE [ID] = 12". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_Event(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String
        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [EventDate] "
            strSQL &= ", [EventTypeID] "
            strSQL &= ", [ReferenceTypeID] "
            strSQL &= ", [ReferenceID] "
            strSQL &= ", [ReferenceID2] "
            strSQL &= ", [ManifestID] "
            strSQL &= ", [ConsignmentID] "
            strSQL &= ", [CNItemLineID] "
            strSQL &= ", [StockOrderID] "
            strSQL &= ", [CustomerOrderID] "
            strSQL &= ", [ReportingDelaySeconds] "
            strSQL &= ", [NotificationEnabled] "
            strSQL &= ", [EventProcessed] "
            strSQL &= ", [UserID] "
            strSQL &= ", [EventGroupGuid] "
            strSQL &= " FROM [Event] "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' Looks up one event by ID through the string overload. When no row matches, the caller gets a
    ''' new cls_Event rather than Nothing, which is what SaveEvent relies on.
    ''' </summary>
    Public Shared Function GetEvent(ByVal lEventID As Long, ByVal typConnection As IConnectionVars) As cls_Event

        Dim typEvent As New cls_Event
        Try
            typEvent = GetEvent(" WHERE [ID] = " & lEventID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEvent

    End Function
    ''' <summary>
    ''' Runs GetSQL_Event with the given clause and returns the first mapped row, or a new cls_Event
    ''' when none matches. When several rows match, which one comes first depends on the database
    ''' unless the clause includes an ORDER BY.
    ''' </summary>
    Public Shared Function GetEvent(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_Event

        Try
            Dim strSQL As String = GetSQL_Event(typConnection, sSearchClause)
            Dim lstList As List(Of cls_Event) = Populate_EventList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If lstList.Count > 0 Then
                Return lstList(0)
            Else
                Return New cls_Event
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Returns every event matching the clause, in the order the database gives unless the clause
    ''' sorts them. The list is empty when nothing matches or the query fails.
    ''' </summary>
    Public Shared Function GetEventList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_Event)

        Dim lstList As New List(Of cls_Event)
        Try

            Dim strSQL As String = GetSQL_Event(typConnection, sSearchClause)
            lstList = Populate_EventList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstList

    End Function

#End Region

#Region "Add To Manifest Events"

    ''' <summary>
    ''' Writes "added to manifest" consignment events. With planning IDs, it reads the manifest
    ''' lines of this manifest and type that came from those plans. It takes direct consignment
    ''' lines (TransportPackageID = 0) and, when lTransportPackageID &gt; 0, also the contents of
    ''' every package-bearing line. The package ID acts only as a switch there and is not used as a
    ''' filter. Without planning IDs, it writes a single event for lConsignmentID with CNItemLineID
    ''' 0. The event type follows the manifest type, as described in the loop below.
    ''' </summary>
    Public Shared Function CreateAddToManifestEvents(ByVal lManifestID As Long,
                                                     ByVal lConsignmentID As Long,
                                                     ByVal lTransportPackageID As Long,
                                                     ByVal lstPlanningIDs As List(Of Long),
                                                     ByVal eManifestType As e_ManifestType,
                                                     ByVal typConnection As IConnectionVars,
                                                     ByVal bWithinTransaction As Boolean) As Boolean
        Dim bSuccess As Boolean = False
        Try
            ' Unlike the other creators, this check sits inside the Try, but it still returns True
            ' when events are disabled.
            If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then Return True

            ' lstPlanningIDs must not be Nothing; Count would throw, and the exception is caught
            ' below.
            If lstPlanningIDs.Count > 0 Then

                Dim sSQL As String = ""
                sSQL = " SELECT DISTINCT TMS_ManifestLine.ConsignmentID, TMS_ManifestLine.CNItemLineID FROM TMS_ManifestLine "
                sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
                ' An Enum concatenated with & contributes its underlying number, so this becomes
                ' IN (n) with a single value.
                sSQL &= " AND ManifestType IN (" & eManifestType & ") "
                ' String.Join on a List(Of Long) joins the numbers with commas: planning IDs {4,
                ' 8} give PrevPlanningID IN (4,8).
                sSQL &= " AND TMS_ManifestLine.PrevPlanningID IN (" & String.Join(",", lstPlanningIDs) & ")"
                sSQL &= " AND TMS_ManifestLine.TransportPackageID = 0 " & vbCrLf
                If lTransportPackageID > 0 Then
                    ' UNION ALL keeps a pair that appears in both halves. A second insert for it
                    ' is skipped by the IF NOT EXISTS in the insert SQL.
                    sSQL &= " UNION ALL " & vbCrLf
                    sSQL &= " SELECT DISTINCT TMS_TransportPackageLine.ConsignmentID, TMS_TransportPackageLine.CNItemLineID FROM TMS_ManifestLine "
                    sSQL &= " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = TMS_ManifestLine.TransportPackageID "
                    sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
                    sSQL &= " AND ManifestType IN (" & eManifestType & ") "
                    sSQL &= " AND TMS_ManifestLine.PrevPlanningID IN (" & String.Join(",", lstPlanningIDs) & ")"
                    sSQL &= " AND TMS_ManifestLine.TransportPackageID > 0 "
                End If

                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error_
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.False_
                        ' One Guid for the whole call groups every event it writes.
                        Dim eventGuid As Guid = Guid.NewGuid

                        For Each drwRow As DataRow In dtsDataset.Tables(0).Rows

                            Dim lCNItemLineID As Long = drwRow("CNItemLineID")
                            ' The lConsignmentID argument is overwritten by each row's value; the
                            ' passed value matters only in the no-planning-ID branch.
                            lConsignmentID = drwRow("ConsignmentID")

                            ' Pickup, Transfer and VanToVanTransfer give AddedToLocalManifestForPickup. Delivery,
                            ' Run and DeliveryCollection give AddedToLocalManifestForDelivery, and Linehaul gives
                            ' AddedToLineHaulManifest. Rows on any other manifest type write nothing, but
                            ' the method still returns True.
                            If eManifestType = e_ManifestType.Pickup Or eManifestType = e_ManifestType.Transfer Or eManifestType = e_ManifestType.VanToVanTransfer Then
                                CreateConsignmentEvent(eEventType.AddedToLocalManifestForPickup, lConsignmentID, lCNItemLineID, lManifestID, eventGuid, typConnection, bWithinTransaction)
                            ElseIf eManifestType = e_ManifestType.Delivery Or eManifestType = e_ManifestType.Run Or eManifestType = e_ManifestType.DeliveryCollection Then
                                CreateConsignmentEvent(eEventType.AddedToLocalManifestForDelivery, lConsignmentID, lCNItemLineID, lManifestID, eventGuid, typConnection, bWithinTransaction)
                            ElseIf eManifestType = e_ManifestType.Linehaul Then
                                CreateConsignmentEvent(eEventType.AddedToLineHaulManifest, lConsignmentID, lCNItemLineID, lManifestID, eventGuid, typConnection, bWithinTransaction)
                            End If

                        Next
                        ' The result is True once rows were found; the individual insert results
                        ' are not checked.
                        Return True
                    Case TrueFalseErrorType.True_
                        'Nothing found
                End Select
                ' An empty result returns False, even though nothing failed.
                Return False
            Else
                Dim eventGuid As Guid = Guid.NewGuid
                If eManifestType = e_ManifestType.Pickup Or eManifestType = e_ManifestType.Transfer Or eManifestType = e_ManifestType.VanToVanTransfer Then
                    CreateConsignmentEvent(eEventType.AddedToLocalManifestForPickup, lConsignmentID, 0, lManifestID, eventGuid, typConnection, bWithinTransaction)
                ElseIf eManifestType = e_ManifestType.Delivery Or eManifestType = e_ManifestType.Run Or eManifestType = e_ManifestType.DeliveryCollection Then
                    CreateConsignmentEvent(eEventType.AddedToLocalManifestForDelivery, lConsignmentID, 0, lManifestID, eventGuid, typConnection, bWithinTransaction)
                ElseIf eManifestType = e_ManifestType.Linehaul Then
                    CreateConsignmentEvent(eEventType.AddedToLineHaulManifest, lConsignmentID, 0, lManifestID, eventGuid, typConnection, bWithinTransaction)
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Writes InTransit consignment events for lines on delivery, linehaul, delivery-collection and
    ''' run manifest lines. Which halves of the query are built depends on the two IDs. With only a
    ''' consignment ID, only consignment lines are read, filtered to that consignment. With only a
    ''' package ID, only the contents of that package are read. With both IDs at 0, every
    ''' consignment line and package on the manifest is read. With both above 0, both halves are
    ''' read, each with its own filter.
    ''' </summary>
    Public Shared Function CreateInTransitEventsForManifestDeliveries(ByVal lManifestID As Long, ByVal lConsignmentID As Long, ByVal lTransportPackageID As Long, ByVal typConnection As IConnectionVars, ByVal bWithinTransaction As Boolean) As Boolean

        Dim bSuccess As Boolean = False
        Try
            If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then Return True

            Dim sSQL As String = ""
            ' Example: lConsignmentID 0 and lTransportPackageID 12 fail this test, so the query is
            ' only the package half with TransportPackageID = 12.
            If lConsignmentID > 0 Or (lConsignmentID = 0 AndAlso lTransportPackageID = 0) Then 'Consignment
                sSQL = " SELECT DISTINCT ConsignmentID, CNItemLineID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
                sSQL &= " AND ManifestType IN (" & e_ManifestType.Delivery & ", " & e_ManifestType.Linehaul & ", " & e_ManifestType.DeliveryCollection & ", " & e_ManifestType.Run & ") "
                sSQL &= " AND TransportPackageID = 0 "
                If lConsignmentID > 0 Then
                    sSQL &= " AND ConsignmentID = " & lConsignmentID
                End If
            End If
            If lTransportPackageID > 0 OrElse (lConsignmentID = 0 AndAlso lTransportPackageID = 0) Then 'Package
                ' UNION ALL is only added when both halves are built, which is the case where both
                ' IDs are 0 or both are above 0.
                If sSQL.Length > 0 Then sSQL &= " UNION ALL "
                sSQL &= " SELECT DISTINCT TMS_TransportPackageLine.ConsignmentID, TMS_TransportPackageLine.CNItemLineID "
                sSQL &= " FROM TMS_ManifestLine "
                sSQL &= " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = TMS_ManifestLine.TransportPackageID "
                sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
                sSQL &= " AND TMS_ManifestLine.ManifestType IN (" & e_ManifestType.Delivery & ", " & e_ManifestType.Linehaul & ", " & e_ManifestType.DeliveryCollection & ", " & e_ManifestType.Run & ") "
                sSQL &= " AND TMS_ManifestLine.TransportPackageID > 0 "
                If lTransportPackageID > 0 Then
                    sSQL &= " AND TMS_ManifestLine.TransportPackageID = " & lTransportPackageID
                End If
            End If
            ' sSQL cannot be empty here: the two conditions above between them cover every
            ' combination of the IDs.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False_

                    ' All InTransit events from this call share one group Guid.
                    Dim eventGuid As Guid = Guid.NewGuid

                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        lConsignmentID = drwRow("ConsignmentID")
                        Dim lCNItemLineID As Long = drwRow("CNItemLineID")
                        ' Insert results are not checked; the method returns True whenever the
                        ' query found rows, and False when it found none or failed.
                        CreateConsignmentEvent(eEventType.InTransit, lConsignmentID, lCNItemLineID, lManifestID, eventGuid, typConnection, bWithinTransaction)
                    Next

                    Return True
                Case TrueFalseErrorType.True_
                    'Nothing found
            End Select
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Same query structure and ID filtering as the delivery method, but it reads pickup,
    ''' van-to-van transfer and transfer manifest lines and writes InProcess events. Its return
    ''' rules are the same as well: True when rows were found, False when none were found or on
    ''' error, and True when events are disabled.
    ''' </summary>
    Public Shared Function CreateInTransitEventsForManifestPickups(ByVal lManifestID As Long, ByVal lConsignmentID As Long, ByVal lTransportPackageID As Long, ByVal typConnection As IConnectionVars, ByVal bWithinTransaction As Boolean) As Boolean

        Dim bSuccess As Boolean = False
        Try
            If clsClientPreferences.GetClientPrefYesNo("ENABLE_EVENTS", typConnection, YesNoType.No) = YesNoType.No Then Return True

            Dim sSQL As String = ""
            If lConsignmentID > 0 Or (lConsignmentID = 0 AndAlso lTransportPackageID = 0) Then 'Consignment
                sSQL = " SELECT DISTINCT ConsignmentID, CNItemLineID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
                sSQL &= " AND ManifestType IN (" & e_ManifestType.Pickup & ", " & e_ManifestType.VanToVanTransfer & ", " & e_ManifestType.Transfer & ") "
                sSQL &= " AND TransportPackageID = 0 "
                If lConsignmentID > 0 Then
                    sSQL &= " AND ConsignmentID = " & lConsignmentID
                End If
            End If
            If lTransportPackageID > 0 OrElse (lConsignmentID = 0 AndAlso lTransportPackageID = 0) Then 'Package
                ' UNION ALL is only added when both halves are built, which is the case where both
                ' IDs are 0 or both are above 0.
                If sSQL.Length > 0 Then sSQL &= " UNION ALL "
                sSQL &= " SELECT DISTINCT TMS_TransportPackageLine.ConsignmentID, TMS_TransportPackageLine.CNItemLineID FROM TMS_ManifestLine"
                sSQL &= " INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = TMS_ManifestLine.TransportPackageID "
                sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
                sSQL &= " AND TMS_ManifestLine.TransportPackageID > 0 "
                sSQL &= " AND ManifestType IN (" & e_ManifestType.Pickup & ", " & e_ManifestType.VanToVanTransfer & ", " & e_ManifestType.Transfer & ") "
                If lTransportPackageID > 0 Then
                    sSQL &= " AND TMS_ManifestLine.TransportPackageID = " & lTransportPackageID
                End If
            End If
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False_

                    Dim eventGuid As Guid = Guid.NewGuid

                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        lConsignmentID = drwRow("ConsignmentID")
                        Dim lCNItemLineID As Long = drwRow("CNItemLineID")
                        ' Every row gets the same InProcess type and the shared group Guid;
                        ' failures of individual inserts do not change the result.
                        CreateConsignmentEvent(eEventType.InProcess, lConsignmentID, lCNItemLineID, lManifestID, eventGuid, typConnection, bWithinTransaction)
                    Next

                    Return True
                Case TrueFalseErrorType.True_
                    'Nothing found
            End Select

            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

#End Region

#Region "Create Notifications"

    ''' <summary>
    ''' Collects the data a notification for this event needs. The event type's parameter entry
    ''' supplies, in TextField1, the name of stored SQL statements. Those statements are loaded,
    ''' joined into one batch with placeholders filled from the event, and run. Each result table
    ''' becomes one DataView. Nothing is returned when the type has no statement name, when the
    ''' batch fails, or when the result has no tables.
    ''' </summary>
    Public Shared Function GetNotificationDataForEvent(ByVal typEvent As cls_Event, ByVal typConnection As IConnectionVars) As List(Of DataView)

        Dim lstReturn As List(Of DataView) = Nothing
        ' The parameter is found by the stored EventTypeID, not by the eEventType enum value.
        Dim sEventInfo As String = clsParam.GetParam(typEvent.EventTypeID, "EVENTTYPE", typConnection.chlHandler).TextField1
        If String.IsNullOrEmpty(sEventInfo) Then Return Nothing

        Dim sbSQL As New System.Text.StringBuilder
        ' The statement name is quoted with Str2SQL before it goes into the WHERE clause.
        Dim lstSQLStatements As List(Of cls_SQLStatements) = clsGridInfo.GetSQLStatements(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sEventInfo), typConnection)
        If lstSQLStatements IsNot Nothing AndAlso lstSQLStatements.Count > 0 Then
            For Each typSQL In lstSQLStatements
                ' Statements are appended with no separator, so each stored statement must end
                ' with whitespace or a terminator for the joined batch to parse.
                sbSQL.Append(typSQL.SQL_Statement)
                ' Replace runs over the whole builder on every pass, so placeholders are filled in
                ' each statement as it is appended. Numbers are inserted bare, while the Guid
                ' arrives already quoted by Str2SQL, so a template must not quote %EventGroupGuid%
                ' itself.
                sbSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
                sbSQL.Replace("%ManifestID%", typEvent.ManifestID)
                sbSQL.Replace("%ConsignmentID%", typEvent.ConsignmentID)
                sbSQL.Replace("%CNItemLineID%", typEvent.CNItemLineID)
                sbSQL.Replace("%CustomerOrderID%", typEvent.CustomerOrderID)
                sbSQL.Replace("%StockOrderID%", typEvent.StockOrderID)
                ' Replacing %ReferenceID% before %ReferenceID2% does not touch the latter, because
                ' the longer token has a "2" before its closing percent sign.
                sbSQL.Replace("%ReferenceID%", typEvent.ReferenceID)
                sbSQL.Replace("%ReferenceID2%", typEvent.ReferenceID2)
                sbSQL.Replace("%EventGroupGuid%", typConnection.dbcConnector.Str2SQL(typEvent.EventGroupGuid.ToString))
            Next
        End If

        Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Case TrueFalseErrorType.Error_
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            ' An empty result still yields views when tables exist, so callers receive each
            ' table's columns with no rows.
            Case TrueFalseErrorType.True_
                If dtsDataset.Tables IsNot Nothing AndAlso dtsDataset.Tables.Count > 0 Then
                    lstReturn = New List(Of DataView)
                    For Each tblTable As DataTable In dtsDataset.Tables
                        lstReturn.Add(New DataView(tblTable))
                    Next
                    Return lstReturn
                Else
                    Return Nothing
                End If
        End Select

        ' The non-empty case falls out of the Select and wraps each result table in a DataView in
        ' the order the batch returned them.
        lstReturn = New List(Of DataView)
        For Each tblTable As DataTable In dtsDataset.Tables
            lstReturn.Add(New DataView(tblTable))
        Next
        Return lstReturn

    End Function

#End Region

#Region "Translations"

    ''' <summary>
    ''' Translates an event type to the matching email/export type, mostly by equal names. The
    ''' exceptions are the three "added" types: AddedToLocalManifestForPickup gives PickupAdded,
    ''' AddedToLocalManifestForDelivery gives DeliveryAdded, and AddedToLineHaulManifest gives
    ''' LinehaulAdded. Any value not listed becomes Generic, so a new eEventType member needs a case
    ''' here and in the reverse method.
    ''' </summary>
    Public Shared Function EventTypeEnumToExportAndMailingTypeEnum(ByVal e As eEventType) As EnumEmailAndExportType

        Select Case e
            Case eEventType.Generic
                Return EnumEmailAndExportType.Generic
            Case eEventType.Charge
                Return EnumEmailAndExportType.Charge
            Case eEventType.AddedToLocalManifestForPickup
                Return EnumEmailAndExportType.PickupAdded
            Case eEventType.Pickup
                Return EnumEmailAndExportType.Pickup
            Case eEventType.InTransit
                Return EnumEmailAndExportType.InTransit
            Case eEventType.InProcess
                Return EnumEmailAndExportType.InProcess
            Case eEventType.Delivery
                Return EnumEmailAndExportType.Delivery
            Case eEventType.DeliveryRun
                Return EnumEmailAndExportType.DeliveryRun
            Case eEventType.AddedToLocalManifestForDelivery
                Return EnumEmailAndExportType.DeliveryAdded
            Case eEventType.LinehaulDepart
                Return EnumEmailAndExportType.LinehaulDepart
            Case eEventType.LinehaulArrive
                Return EnumEmailAndExportType.LinehaulArrive
            Case eEventType.AddedToLineHaulManifest
                Return EnumEmailAndExportType.LinehaulAdded
            Case eEventType.StockOrderAdded
                Return EnumEmailAndExportType.StockOrderAdded
            Case eEventType.StockOrderClosed
                Return EnumEmailAndExportType.StockOrderClosed
            Case eEventType.CustomerOrderAdded
                Return EnumEmailAndExportType.CustomerOrderAdded
            Case eEventType.CustomerOrderClosed
                Return EnumEmailAndExportType.CustomerOrderClosed
            Case eEventType.CreateStockOrder
                Return EnumEmailAndExportType.CreateStockOrder
            Case eEventType.ChangeCurrentWarehouse
                Return EnumEmailAndExportType.ChangeCurrentWarehouse
            Case eEventType.Putaway
                Return EnumEmailAndExportType.Putaway
            Case eEventType.WarehouseLocationChange
                Return EnumEmailAndExportType.WarehouseLocationChange
            Case eEventType.CreateConsignment
                Return EnumEmailAndExportType.CreateConsignment
            Case eEventType.CreateCustomerOrder
                Return EnumEmailAndExportType.CreateCustomerOrder
            Case eEventType.TaskCompleted
                Return EnumEmailAndExportType.TaskCompleted
            Case eEventType.NoPickupQty
                Return EnumEmailAndExportType.NoPickupQty
            Case eEventType.NoPickupZero
                Return EnumEmailAndExportType.NoPickupZero
            Case eEventType.NoPickupOvers
                Return EnumEmailAndExportType.NoPickupOvers
            Case Else
                Return EnumEmailAndExportType.Generic
        End Select

    End Function
    ''' <summary>
    ''' The inverse of the method above: every listed pair maps back to the value it came from.
    ''' Unlisted values fall back to eEventType.Generic.
    ''' </summary>
    Public Shared Function ExportAndMailingTypeEnumToEventTypeEnum(ByVal e As EnumEmailAndExportType) As eEventType

        Select Case e
            Case EnumEmailAndExportType.Generic
                Return eEventType.Generic
            Case EnumEmailAndExportType.Charge
                Return eEventType.Charge
            Case EnumEmailAndExportType.PickupAdded
                Return eEventType.AddedToLocalManifestForPickup
            Case EnumEmailAndExportType.Pickup
                Return eEventType.Pickup
            Case EnumEmailAndExportType.InTransit
                Return eEventType.InTransit
            Case EnumEmailAndExportType.InProcess
                Return eEventType.InProcess
            Case EnumEmailAndExportType.Delivery
                Return eEventType.Delivery
            Case EnumEmailAndExportType.DeliveryRun
                Return eEventType.DeliveryRun
            Case EnumEmailAndExportType.DeliveryAdded
                Return eEventType.AddedToLocalManifestForDelivery
            Case EnumEmailAndExportType.LinehaulDepart
                Return eEventType.LinehaulDepart
            Case EnumEmailAndExportType.LinehaulArrive
                Return eEventType.LinehaulArrive
            Case EnumEmailAndExportType.LinehaulAdded
                Return eEventType.AddedToLineHaulManifest
            Case EnumEmailAndExportType.StockOrderAdded
                Return eEventType.StockOrderAdded
            Case EnumEmailAndExportType.StockOrderClosed
                Return eEventType.StockOrderClosed
            Case EnumEmailAndExportType.CustomerOrderAdded
                Return eEventType.CustomerOrderAdded
            Case EnumEmailAndExportType.CustomerOrderClosed
                Return eEventType.CustomerOrderClosed
            Case EnumEmailAndExportType.CreateStockOrder
                Return eEventType.CreateStockOrder
            Case EnumEmailAndExportType.ChangeCurrentWarehouse
                Return eEventType.ChangeCurrentWarehouse
            Case EnumEmailAndExportType.Putaway
                Return eEventType.Putaway
            Case EnumEmailAndExportType.WarehouseLocationChange
                Return eEventType.WarehouseLocationChange
            Case EnumEmailAndExportType.CreateConsignment
                Return eEventType.CreateConsignment
            Case EnumEmailAndExportType.CreateCustomerOrder
                Return eEventType.CreateCustomerOrder
            Case EnumEmailAndExportType.TaskCompleted
                Return eEventType.TaskCompleted
            Case EnumEmailAndExportType.NoPickupQty
                Return eEventType.NoPickupQty
            Case EnumEmailAndExportType.NoPickupZero
                Return eEventType.NoPickupZero
            Case EnumEmailAndExportType.NoPickupOvers
                Return eEventType.NoPickupOvers
            Case Else
                Return eEventType.Generic

        End Select

    End Function

#End Region

End Class
