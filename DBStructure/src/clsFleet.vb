' Loads, checks and saves vehicle fleet records in the Fleet table and its Fleet_ML translation
' table, and builds the SQL that keeps odometer, average-distance and status columns current.
' Reads run GetSQL_Fleet, then the connector's GetDataSet, then Populate_FleetList, and GetFleet
' adds status details from the VEHICLE_STATUS parameters for the single record it returns. Writes
' are built as SQL text by the GetSQL_ methods and run through the connector's transaction calls,
' so InsertFleet and UpdateFleet depend on BeginTransaction, ExecTransaction, Identity and
' CommitTransaction or RollbackTransaction being used on the same connector in that order. Errors
' go to the connection's handler instead of being thrown, so callers see empty entities, Nothing,
' empty strings, False or a LogCriticalError statement rather than an exception. The class also
' answers code and description lookups through the iGetDetails interface.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports Enums
Imports LANTAVIA.Entities
Imports sysLantaviaGlobals
''' <summary>
''' Every member except GetDetails is Shared, so an instance is only needed to call GetDetails
''' through iGetDetails.
''' </summary>
Public Class clsFleet
    Implements iGetDetails
    ''' <summary>
    ''' Looks up one fleet by ID by handing " WHERE ID = n" to the condition overload; this works
    ''' because GetSQL_Fleet exposes ID as a plain column of its derived table. A missing row gives
    ''' a new empty entity, so callers such as IsExist_Fleet test ID &gt; 0 instead of testing for
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetFleet(ByVal lFleetID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_Fleet
        ' The New here is replaced by the overload's result. If that overload hits an exception it
        ' returns Nothing, and Nothing is what this method passes on.
        Dim typFleet As New LANTAVIA.Entities.cls_Fleet
        Try
            typFleet = DBStructure.clsFleet.GetFleet(" WHERE ID = " & lFleetID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFleet
    End Function

    ''' <summary>
    ''' Runs GetSQL_Fleet with the caller's condition and keeps only the first row. With several
    ''' matches the others are dropped in whatever order the database returns them, unless the
    ''' condition adds an ORDER BY. Status code, description and numeric value are filled in only
    ''' for the record returned. No match gives a new empty entity. An exception gives Nothing,
    ''' because typFleet is assigned only in the no-match branch.
    ''' </summary>
    Public Shared Function GetFleet(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_Fleet
        Dim typFleet As LANTAVIA.Entities.cls_Fleet
        Try
            Dim lstFleet As List(Of LANTAVIA.Entities.cls_Fleet)
            Dim sSQL As String
            sSQL = DBStructure.clsFleet.GetSQL_Fleet(sCondition, typConnection)
            ' Populate_FleetList handles the empty and failed dataset cases itself and returns an
            ' empty list for both, so Count is the only check needed here.
            lstFleet = DBStructure.clsFleet.Populate_FleetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstFleet.Count > 0 Then
                clsFleet.PopulateFleetStatus(lstFleet(0), typConnection)
                Return (lstFleet(0))
            Else
                typFleet = New LANTAVIA.Entities.cls_Fleet()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFleet
    End Function

    ''' <summary>
    ''' Inserts the Fleet row, then a TMS_Odometer row and a TMS_OdometerReading row keyed to the
    ''' new ID. Each step runs only if the one before it succeeded. With bWithinTxn False, the
    ''' method opens its own transaction, commits or rolls it back, and reports a failed step. With
    ''' True, the caller's transaction is used, and this method neither commits, rolls back nor
    ''' reports a False result; all of that is left to the caller. Returns True only when every
    ''' statement, and the commit if this method owns the transaction, succeeded.
    ''' </summary>
    Public Shared Function InsertFleet(ByVal typFleet As LANTAVIA.Entities.cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim bSuccess As Boolean
            Dim sSQL As String = ""
            ' Both odometer objects are built from the entity before any SQL runs. Their FleetID
            ' is set only once the Fleet row exists and its identity is known.
            Dim typOdometer As LANTAVIA.Entities.cls_TMS_Odometer = clsFleet.PopulateOdometer(typFleet, typConnection)
            Dim typOdometerReading As LANTAVIA.Entities.cls_TMS_OdometerReading = clsFleet.PopulateOdometerReading(typFleet, typConnection)

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            ' With _AutoNumber set, the fleet number is computed inside SQL from the FLEET
            ' numbering expression into @FleetNo. The DECLARE and SET are put in front of the
            ' INSERT in the same string because a T-SQL variable lives for one batch only. Run as
            ' separate statements, the INSERT would not see @FleetNo.
            If typFleet._AutoNumber Then
                sSQL &= " DECLARE @FleetNo AS nvarchar(20) "
                sSQL &= " SET @FleetNo = (" & DBStructure.clsCommonFunctions.GenerateNumber(typConnection, "FLEET", "", "", False, "", 0, False) & ")"
            End If

            sSQL &= DBStructure.clsFleet.GetSQL_Insert_Fleet(typFleet, typConnection)

            ' The identity is read straight after the Fleet insert, before either odometer insert
            ' runs, so the value taken is the one for the Fleet row.
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess Then
                typFleet.ID = typConnection.dbcConnector.Identity()
            End If
            If bSuccess Then
                ' The odometer row gets the new fleet's ID together with the install reading and
                ' offset worked out by PopulateOdometer.
                typOdometer.FleetID = typFleet.ID
                sSQL = clsOdometer.GetSQL_Insert_TMS_Odometer(typOdometer, typConnection, "")
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess Then
                ' The first reading row gets the same fleet ID. Its kilometres match the current
                ' odometer columns just written into the Fleet row.
                typOdometerReading.FleetID = typFleet.ID
                sSQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdometerReading, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            With typFleet
                ' When the number was generated in SQL, the entity still holds the FleetNo it came
                ' in with, so the stored value is read back by ID. This read happens before the
                ' commit and on the same connector.
                If bSuccess And typFleet._AutoNumber Then
                    typFleet.FleetNo = clsFleet.GetFleetNo(typFleet.ID, typConnection)
                End If
            End With
            If Not bWithinTxn Then
                ' The result of CommitTransaction replaces bSuccess, so a failed commit also leads
                ' to the rollback and error report below.
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' No exception exists on this path, so GetErrorException supplies the
                    ' connector's last error for the report.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the FleetNo column of the base Fleet table, not a value from Fleet_ML. Returns an
    ''' empty string when the row is missing or the query fails. A failure is reported; a missing
    ''' row is not.
    ''' </summary>
    Private Shared Function GetFleetNo(ByVal lFleetID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sFleetNo As String = ""
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT [FleetNo] FROM [Fleet] WHERE [ID] = " & lFleetID
            With typConnection.dbcConnector
                Dim dstClauses As DataSet
                dstClauses = .GetDataSet(sSQL)
                ' DatasetIsEmpty has three outcomes: Failed when the query errored, True when
                ' there are no rows, and False when there is at least one row. Only the False
                ' branch may index Rows(0). The same three-way test appears throughout this class.
                Select Case .DatasetIsEmpty(dstClauses)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Failed
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)
                    Case LANTAVIA.Enums.TrueFalseErrorType.True
                        ' no records found
                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        sFleetNo = dstClauses.Tables(0).Rows(0)("FleetNo").ToString()
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sFleetNo
    End Function
    ''' <summary>
    ''' Uses the same query path as GetFleet but returns every matching row and does not call
    ''' PopulateFleetStatus, so the status fields of list items keep their defaults. sSearchClause
    ''' is appended as given after the derived table. It must start with WHERE or ORDER BY, or be
    ''' empty to return all fleets. An error gives an empty or partly filled list, never Nothing.
    ''' </summary>
    Public Shared Function GetFleetList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_Fleet)
        Dim lstFleet As New List(Of LANTAVIA.Entities.cls_Fleet)
        Try
            Dim sSQL As String = DBStructure.clsFleet.GetSQL_Fleet(sSearchClause, typConnection)
            lstFleet = DBStructure.clsFleet.Populate_FleetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstFleet
    End Function

    ''' <summary>
    ''' Builds the odometer row written on insert. The offset is the actual opening reading minus
    ''' the indicated one. For example, an actual reading of 120,500 and an indicated reading of
    ''' 120,000 give an offset of 500, and the stored install reading is the indicated 120,000.
    ''' </summary>
    Private Shared Function PopulateOdometer(ByVal typFleet As LANTAVIA.Entities.cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_Odometer
        Dim typOdometer As New LANTAVIA.Entities.cls_TMS_Odometer
        Try
            ' Populates an empty Odometer Object with values taken off the Fleet record
            ' so it can be written in the TMS_Odometer table for reference

            ' Work out an offset for this odometer
            Dim lOffset As Integer
            lOffset = typFleet.OpeningActualOdometer - typFleet.OpeningIndicatedOdometer
            With typOdometer
                .InstallOdomKms = typFleet.OpeningIndicatedOdometer
                .Offset = lOffset
                ' Today carries the date only, so the install time is midnight.
                .InstallDate = Today
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typOdometer
    End Function

    ''' <summary>
    ''' Unlike PopulateOdometer, this uses the fleet's current OdometerIndicated and OdometerActual
    ''' rather than the opening values, so the first reading agrees with the odometer columns stored
    ''' on the Fleet row. Confirmed is set to Yes, and GetSQL_Update_FleetAverageKM counts only
    ''' readings whose Confirmed column is 1. ReferenceID is 0 and FleetID is left unset for the
    ''' caller to fill in, as InsertFleet does once the identity is known.
    ''' </summary>
    Public Shared Function PopulateOdometerReading(ByVal typFleet As LANTAVIA.Entities.cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_OdometerReading
        Dim typOdometerReading As New LANTAVIA.Entities.cls_TMS_OdometerReading
        Try
            ' Populates an empty OdometerReading Object with values taken off the Fleet record
            ' so it can be written in the OdometerReading table for reference

            With typOdometerReading
                .ReadDate = Today
                .IndicatedOdomKms = typFleet.OdometerIndicated
                .ActualOdomKms = typFleet.OdometerActual
                .TypeID = typFleet.OdometerReadingTypeID
                .DateEntered = Today
                .Confirmed = LANTAVIA.Enums.YesNoType.Yes
                .ReferenceID = 0
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typOdometerReading
    End Function
    ''' <summary>
    ''' Checks whether a fleet number is already used by a record other than lExceptID. Pass the
    ''' edited record's ID so that saving an unchanged number is not counted as a clash. With the
    ''' default 0, every row with a different ID counts. The test runs against the derived table
    ''' from GetSQL_Fleet, so it compares with the FleetNo column produced there for the current
    ''' language. Any failure, including GetFleet returning Nothing, ends in False, meaning "not
    ''' found".
    ''' </summary>
    Public Shared Function IsExist_Fleet(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bExists As Boolean = False
        Try
            ' returns false if not found
            ' returns true if found
            Dim typFleet As LANTAVIA.Entities.cls_Fleet
            ' Str2SQL turns the code into a SQL literal, and lExceptID is appended as a bare
            ' number. [Fleet].[ID] refers to the derived table's alias, which GetSQL_Fleet also
            ' names [Fleet].
            typFleet = DBStructure.clsFleet.GetFleet(" WHERE [FleetNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [Fleet].[ID] <> " & lExceptID, typConnection)
            If typFleet.ID > 0 Then
                bExists = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Vehicle numbers are checked only within one fleet group, so the query is limited to
    ''' lFleetGroupID and skips lExceptID. It reads the base Fleet table directly, without the
    ''' multilingual join. A failed query returns True, so a caller that blocks duplicates also
    ''' blocks when the check could not run. Only an exception falls through to False.
    ''' </summary>
    Public Shared Function IsExist_FleetVehicleNo(ByVal sVehicleNo As String, ByVal lFleetGroupID As Long, ByVal lExceptID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bExists As Boolean = False
        Dim dstFleetVehicleNo As DataSet
        Dim sSQL As String = ""
        Try
            ' Str2SQL converts the text into a SQL literal, while the numeric IDs on the following
            ' lines are concatenated as plain numbers.
            sSQL = "SELECT ID FROM Fleet WHERE [FleetVehicleNo] = " & typConnection.dbcConnector.Str2SQL(sVehicleNo)
            sSQL &= " AND [Fleet].[FleetGroupID] = " & lFleetGroupID
            sSQL &= "AND [Fleet].[ID] <> " & lExceptID
            dstFleetVehicleNo = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstFleetVehicleNo)
                Case LANTAVIA.Enums.TrueFalseErrorType.Failed
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Assume true
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    ' No records found
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Found it
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Updates Fleet Record.
    ''' Dictionary Description: To update Fleet record.
    ''' </summary>
    ''' <param name="typFleet"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' INPUT: Dictionary of values to update
    ''' PROCESSING: Updates the underlying table.
    ''' OUTPUT: Success/Failure of operation
    ''' </remarks>
    Public Shared Function UpdateFleet(ByVal typFleet As LANTAVIA.Entities.cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Always runs in its own transaction and takes no bWithinTxn option. A failed
        ' BeginTransaction returns False at once and reports nothing. When editing in a
        ' non-default language with multilingual display-only off, the base row keeps its existing
        ' language-dependent texts. clsFleet_ML.Update_Fleet_ML then stores the current language's
        ' texts in the same transaction, so both writes commit or roll back together.
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            bSuccess = typConnection.dbcConnector.BeginTransaction()
            If Not bSuccess Then
                Return False
            End If
            ' Chooses the full update when edits can only be in the default language: either the
            ' system is set to multilingual display only, or the current language is the default
            ' one.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_Fleet(typFleet, typConnection)
            Else
                ' The NonML statement leaves FleetNo, AccessoryEquipment and EngineModelSeries
                ' untouched. It does write ExternalVehicleID and CustomerFleet.
                sSQL = GetSQL_Update_Fleet_NonML(typFleet, typConnection)
            End If

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Apart from bSuccess, this test is the exact negation of the branch test above. The
            ' _ML update therefore runs exactly when the NonML statement was used and succeeded.
            If bSuccess AndAlso Not (sysInfo.MultiLingualDisplayOnly) And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                bSuccess = clsFleet_ML.Update_Fleet_ML(typFleet, typConnection)
            End If
            ' The commit result feeds bSuccess, so a failed commit is rolled back and reported in
            ' the same way as a failed statement.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Copies the code, description and NumField1 of the VEHICLE_STATUS parameter whose ID is
    ''' FleetStatusID into the entity's underscore status fields. These are derived copies: no
    ''' statement in this class writes them back. After GetSQL_SetFleetStatus changes the ID, they
    ''' are current again only after the next GetFleet.
    ''' </summary>
    Public Shared Sub PopulateFleetStatus(ByVal typFleet As LANTAVIA.Entities.cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typParam As LANTAVIA.Entities.cls_Param = typConnection.prmParameters.GetParamClass("VEHICLE_STATUS", typFleet.FleetStatusID)

            With typParam
                typFleet._FleetStatusCode = .Code
                typFleet._FleetStatusDescription = .Description
                typFleet._FleetStatusNumeric = .NumField1
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Populates Fleet Class.
    ''' </summary>
    ''' <param name="dstDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' INPUT: dataset of loaded Fleet records, Get system database connection
    ''' PROCESSING: Populate Fleet Class
    ''' OUTPUT: Fleet class
    ''' </remarks>
    Public Shared Function Populate_Fleet(ByVal dstDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_Fleet
        ' Builds the whole list and returns its first element, so only the first row of the
        ' dataset is used whatever its size. Status fields are not filled. An empty or failed
        ' dataset gives a new empty entity.
        Dim typFleet As LANTAVIA.Entities.cls_Fleet
        Try

            Dim lstFleet As List(Of LANTAVIA.Entities.cls_Fleet) = Populate_FleetList(dstDataset, typConnection)
            If lstFleet.Count > 0 Then
                typFleet = lstFleet(0)
                Return (lstFleet(0))
            Else
                typFleet = New LANTAVIA.Entities.cls_Fleet()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFleet
    End Function
    ''' <summary>
    ''' Populates Fleet Class.
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' INPUT: dataset of loaded Fleet records, Get system database connection
    ''' PROCESSING: Populate a list of Fleet Class
    ''' OUTPUT: list of Fleet class
    ''' </remarks>
    Public Shared Function Populate_FleetList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_Fleet)
        ' Maps each row of the first table to an entity by column name, so the dataset must come
        ' from a query that returns every column read here, as GetSQL_Fleet does. Adding a field
        ' means changing both. Text columns pass through ToString, which turns DBNull into an
        ' empty string. Nullable dates and ExternalVehicleID are assigned only when they are not
        ' DBNull. Other columns are assigned directly and can throw on a DBNull. Because the Try
        ' wraps the whole loop, rows added before a failure are returned and the rest are dropped.
        Dim lstFleet As New List(Of LANTAVIA.Entities.cls_Fleet)
        Try

            ' The With block serves only the GetErrorException call in the Failed branch.
            With typConnection.dbcConnector
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Failed
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)

                    Case LANTAVIA.Enums.TrueFalseErrorType.True
                        ' no records found

                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        For Each drwLine As DataRow In dtsDataset.Tables(0).Rows
                            Dim typFleet As New LANTAVIA.Entities.cls_Fleet
                            'Populate Field values
                            typFleet.ID = drwLine("ID")
                            typFleet.FleetNo = drwLine("FleetNo").ToString
                            typFleet.VehicleTypeID = drwLine("VehicleTypeID")
                            typFleet.VehicleMakeID = drwLine("VehicleMakeID")
                            typFleet.VehicleModelID = drwLine("VehicleModelID")
                            typFleet.FleetStatusID = drwLine("FleetStatusID")
                            typFleet.RegistrationNo = drwLine("RegistrationNo").ToString
                            typFleet.RegisteredStateID = drwLine("RegisteredStateID")
                            ' Skipping a DBNull date leaves the entity's default value in place,
                            ' so "no date" and the default cannot be told apart after loading.
                            If Not IsDBNull(drwLine("InServiceDate")) Then typFleet.InServiceDate = drwLine("InServiceDate")
                            If Not IsDBNull(drwLine("OutServiceDate")) Then typFleet.OutServiceDate = drwLine("OutServiceDate")
                            typFleet.YearFirstRegistered = drwLine("YearFirstRegistered")
                            typFleet.GCM = drwLine("GCM")
                            typFleet.GVM = drwLine("GVM")
                            typFleet.YearManufacture = drwLine("YearManufacture")
                            typFleet.Tare = drwLine("Tare")
                            typFleet.FuelTypeID = drwLine("FuelTypeID")
                            typFleet.AccessoryEquipment = drwLine("AccessoryEquipment").ToString
                            typFleet.PalletCapacity = drwLine("PalletCapacity")

                            ' LastOdometerReading is the only date converted explicitly with
                            ' CDate; the other dates rely on implicit conversion from the row
                            ' value.
                            If Not IsDBNull(drwLine("LastOdometerReading")) Then typFleet.LastOdometerReading = CDate(drwLine("LastOdometerReading"))
                            typFleet.OdometerIndicated = drwLine("OdometerIndicated")
                            typFleet.OdometerActual = drwLine("OdometerActual")
                            typFleet.OdometerReadingTypeID = drwLine("OdometerReadingTypeID")

                            typFleet.AverageKM = drwLine("AverageKM")
                            typFleet.OwningBranchID = drwLine("OwningBranchID")
                            typFleet.OperatingBranchID = drwLine("OperatingBranchID")
                            typFleet.FuelCapacity = drwLine("FuelCapacity")
                            typFleet.ChassisNo = drwLine("ChassisNo").ToString
                            typFleet.BodySizeInternalLength = drwLine("BodySizeInternalLength")
                            typFleet.BodySizeInternaHeight = drwLine("BodySizeInternaHeight")
                            typFleet.BodySizeInternaWidth = drwLine("BodySizeInternaWidth")
                            typFleet.CubicCapacity = drwLine("CubicCapacity")
                            typFleet.WeightCapacity = drwLine("WeightCapacity")
                            typFleet.LitreCapacity = drwLine("LitreCapacity")
                            typFleet.EngineMakeID = drwLine("EngineMakeID")
                            typFleet.EngineNoOnBlock = drwLine("EngineNoOnBlock").ToString
                            typFleet.EngineModelSeries = drwLine("EngineModelSeries").ToString
                            typFleet.HorsePower = drwLine("HorsePower")
                            typFleet.OpeningIndicatedOdometer = drwLine("OpeningIndicatedOdometer")
                            typFleet.OpeningActualOdometer = drwLine("OpeningActualOdometer")
                            If Not IsDBNull(drwLine("PurchaseDate")) Then typFleet.PurchaseDate = drwLine("PurchaseDate")
                            typFleet.PurchasePrice = drwLine("PurchasePrice")
                            typFleet.GL_Location = drwLine("GL_Location")
                            typFleet.GL_CostCentreID = drwLine("GL_CostCentreID")
                            typFleet.GL_AccountID = drwLine("GL_AccountID")
                            If Not IsDBNull(drwLine("RegistrationDueDate")) Then typFleet.RegistrationDueDate = drwLine("RegistrationDueDate")

                            If Not IsDBNull(drwLine("SaleDate")) Then typFleet.SaleDate = drwLine("SaleDate")
                            typFleet.SalePrice = drwLine("SalePrice")


                            If Not IsDBNull(drwLine("InsuranceDueDate")) Then typFleet.InsuranceDueDate = drwLine("InsuranceDueDate")
                            typFleet.InsuranceCompanyID = drwLine("InsuranceCompanyID")
                            typFleet.InsuranceValue = drwLine("InsuranceValue")
                            typFleet.PolicyNo = drwLine("PolicyNo").ToString
                            typFleet.OwnerTypeID = drwLine("OwnerTypeID")
                            typFleet.OwnerID = drwLine("OwnerID")
                            typFleet.OperatingDepotID = drwLine("OperatingDepotID")
                            typFleet.LicenseTypeRequiredID = drwLine("LicenseTypeRequiredID")
                            If Not IsDBNull(drwLine("LastUpdated")) Then typFleet.LastUpdated = drwLine("LastUpdated")
                            typFleet.CommodityID = drwLine("CommodityID")
                            typFleet.UserDef1ID = drwLine("UserDef1ID")
                            typFleet.UserDef2ID = drwLine("UserDef2ID")
                            typFleet.UserDef3ID = drwLine("UserDef3ID")
                            typFleet.AverageKMLitre = drwLine("AverageKMLitre")
                            typFleet.SleeperEquiped = drwLine("SleeperEquiped")
                            typFleet.FleetGroupID = drwLine("FleetGroupID")
                            typFleet.FleetVehicleNo = drwLine("FleetVehicleNo")
                            typFleet.SalesAreaID = drwLine("SalesAreaID")
                            typFleet.GPSUnit = drwLine("GPSUnit").ToString
                            typFleet.TankLicenceNo = drwLine("TankLicenceNo").ToString
                            If Not IsDBNull(drwLine("TankLicenceDueDate")) Then typFleet.TankLicenceDueDate = drwLine("TankLicenceDueDate")
                            typFleet.UpdatedByID = drwLine("UpdatedByID")
                            If Not IsDBNull(drwLine("CreatedDate")) Then typFleet.CreatedDate = drwLine("CreatedDate")
                            typFleet.CreatedByID = drwLine("CreatedByID")
                            typFleet.GPSSystemID = drwLine("GPSSystemID")
                            typFleet.NHVRAccreditationFlag = drwLine("NHVRAccreditationFlag")
                            typFleet.LabelNo = drwLine("LabelNo").ToString
                            If Not IsDBNull(drwLine("CertOfFitnessDate")) Then typFleet.CertOfFitnessDate = drwLine("CertOfFitnessDate")
                            typFleet.MaintenanceFlag = drwLine("MaintenanceFlag")
                            If Not IsDBNull(drwLine("MaintenanceEntryDate")) Then typFleet.MaintenanceEntryDate = drwLine("MaintenanceEntryDate")
                            If Not IsDBNull(drwLine("MaintenanceExitDate")) Then typFleet.MaintenanceExitDate = drwLine("MaintenanceExitDate")
                            typFleet.MassFlag = drwLine("MassFlag")
                            If Not IsDBNull(drwLine("MassEntryDate")) Then typFleet.MassEntryDate = drwLine("MassEntryDate")
                            If Not IsDBNull(drwLine("MassExitDate")) Then typFleet.MassExitDate = drwLine("MassExitDate")
                            If Not IsDBNull(drwLine("ServiceDueDate")) Then typFleet.ServiceDueDate = drwLine("ServiceDueDate")
                            If Not IsDBNull(drwLine("HydrostaticTestingDueDate")) Then typFleet.HydrostaticTestingDueDate = drwLine("HydrostaticTestingDueDate")
                            If Not IsDBNull(drwLine("VentValveTestingDueDate")) Then typFleet.VentValveTestingDueDate = drwLine("VentValveTestingDueDate")
                            If Not IsDBNull(drwLine("ExternalVehicleID")) Then typFleet.ExternalVehicleID = drwLine("ExternalVehicleID")
                            typFleet.CustomerFleet = drwLine("CustomerFleet")

                            lstFleet.Add(typFleet)
                        Next drwLine
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstFleet
    End Function

    ''' <summary>
    ''' Selects from Fleet left-joined to the Fleet_ML row for the current language, then wraps the
    ''' result in a derived table also named [Fleet]. The wrapper lets a condition name output
    ''' columns such as FleetNo, which come from GenerateMLFieldStatement, and it keeps conditions
    ''' written as [Fleet].[ID] working. sCondition is appended exactly as passed, after the closing
    ''' alias.
    ''' </summary>
    Public Shared Function GetSQL_Fleet(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [Fleet].[ID], "
            ' The fragment from GenerateMLFieldStatement has to provide its own trailing comma.
            ' The literal before it ends with a comma, and the next literal starts with a bare
            ' column name. The same applies to the AccessoryEquipment and EngineModelSeries
            ' fragments below.
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("FleetNo", "Fleet", "Fleet_ML", "")
            sSQL &= "  [VehicleTypeID] "
            sSQL &= ", [VehicleMakeID] "
            sSQL &= ", [VehicleModelID] "
            sSQL &= ", [FleetStatusID] "
            sSQL &= ", [RegistrationNo] "
            sSQL &= ", [RegisteredStateID] "
            sSQL &= ", [InServiceDate] "
            sSQL &= ", [OutServiceDate] "
            sSQL &= ", [YearFirstRegistered] "
            sSQL &= ", [GCM] "
            sSQL &= ", [GVM] "
            sSQL &= ", [YearManufacture] "
            sSQL &= ", [Tare] "
            sSQL &= ", [FuelTypeID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("AccessoryEquipment", "Fleet", "Fleet_ML", "")
            sSQL &= "  [PalletCapacity] "
            sSQL &= ", [LastOdometerReading] "
            sSQL &= ", [OdometerIndicated] "
            sSQL &= ", [OdometerActual] "
            sSQL &= ", [OdometerReadingTypeID] "
            sSQL &= ", [AverageKM] "
            sSQL &= ", [OwningBranchID] "
            sSQL &= ", [OperatingBranchID] "
            sSQL &= ", [FuelCapacity] "
            sSQL &= ", [ChassisNo] "
            sSQL &= ", [BodySizeInternalLength] "
            sSQL &= ", [BodySizeInternaHeight] "
            sSQL &= ", [BodySizeInternaWidth] "
            sSQL &= ", [CubicCapacity] "
            sSQL &= ", [WeightCapacity] "
            sSQL &= ", [LitreCapacity] "
            sSQL &= ", [EngineMakeID] "
            sSQL &= ", [EngineNoOnBlock], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("EngineModelSeries", "Fleet", "Fleet_ML", "")
            sSQL &= "  [HorsePower] "
            sSQL &= ", [OpeningIndicatedOdometer] "
            sSQL &= ", [OpeningActualOdometer] "
            sSQL &= ", [PurchaseDate] "
            sSQL &= ", [PurchasePrice] "
            sSQL &= ", [GL_Location] "
            sSQL &= ", [GL_CostCentreID] "
            sSQL &= ", [GL_AccountID] "
            sSQL &= ", [RegistrationDueDate] "
            sSQL &= ", [TankLicenceNo] "
            sSQL &= ", [TankLicenceDueDate] "
            sSQL &= ", [SaleDate] "
            sSQL &= ", [SalePrice] "
            sSQL &= ", [InsuranceDueDate] "
            sSQL &= ", [InsuranceCompanyID] "
            sSQL &= ", [InsuranceValue] "
            sSQL &= ", [PolicyNo] "
            sSQL &= ", [OwnerTypeID] "
            sSQL &= ", [OwnerID] "
            sSQL &= ", [OperatingDepotID] "
            sSQL &= ", [LicenseTypeRequiredID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UpdatedByID] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [CommodityID] "
            sSQL &= ", [UserDef1ID] "
            sSQL &= ", [UserDef2ID] "
            sSQL &= ", [UserDef3ID] "
            sSQL &= ", [AverageKMLitre] "
            sSQL &= ", [SleeperEquiped] "
            sSQL &= ", [FleetGroupID] "
            sSQL &= ", [FleetVehicleNo] "
            sSQL &= ", [SalesAreaID] "
            sSQL &= ", [GPSUnit] "
            sSQL &= ", [GPSSystemID] "
            sSQL &= ", [NHVRAccreditationFlag] "
            sSQL &= ", [LabelNo] "
            sSQL &= ", [CertOfFitnessDate] "
            sSQL &= ", [MaintenanceFlag] "
            sSQL &= ", [MaintenanceEntryDate] "
            sSQL &= ", [MaintenanceExitDate] "
            sSQL &= ", [MassFlag] "
            sSQL &= ", [MassEntryDate] "
            sSQL &= ", [MassExitDate] "
            sSQL &= ", [ServiceDueDate] "
            sSQL &= ", [HydrostaticTestingDueDate] "
            sSQL &= ", [VentValveTestingDueDate] "
            sSQL &= ", [ExternalVehicleID] "
            sSQL &= ", [CustomerFleet] "
            sSQL &= " FROM [Fleet] "
            ' The LanguageID test sits in the ON clause rather than a WHERE. This keeps fleets
            ' that have no Fleet_ML row for this language. Moved into a WHERE, it would drop those
            ' fleets from every lookup built on this query.
            sSQL &= " LEFT JOIN [Fleet_ML] On [Fleet_ML].[FleetID] = [Fleet].[ID] "
            sSQL &= " And [Fleet_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL &= " ) As [Fleet] "
            sSQL &= sCondition
        Catch ex As Exception
            ' On any exception the method returns a call to the LogCriticalError procedure instead
            ' of a SELECT, so a caller that runs the returned text executes that procedure. Every
            ' other GetSQL_ method in this class does the same in its Catch.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes every editable column of the base row, including the three language-dependent texts
    ''' FleetNo, AccessoryEquipment and EngineModelSeries. It leaves out the odometer columns,
    ''' AverageKM, AverageKMLitre, the opening odometer values and the creation stamp. Those are set
    ''' by GetSQL_Insert_Fleet, GetSQL_UpdateFleetOdo and the two average methods, so a full save
    ''' does not overwrite them with values the entity may have loaded earlier.
    ''' </summary>
    Public Shared Function GetSQL_Update_Fleet(ByVal typFleet As cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFleet
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET "
                sSQL &= "  [FleetNo] = " & typConnection.dbcConnector.Str2SQL(.FleetNo)
                sSQL &= ", [VehicleTypeID] = " & .VehicleTypeID
                sSQL = sSQL & ", [VehicleMakeID] = " & .VehicleMakeID
                sSQL = sSQL & ", [VehicleModelID] = " & .VehicleModelID
                sSQL = sSQL & ", [FleetStatusID] = " & .FleetStatusID
                sSQL = sSQL & ", [RegistrationNo] = " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL = sSQL & ", [RegisteredStateID] = " & .RegisteredStateID
                sSQL = sSQL & ", [InServiceDate] = " & typConnection.dbcConnector.Date2SQL(.InServiceDate)
                sSQL = sSQL & ", [OutServiceDate] = " & typConnection.dbcConnector.Date2SQL(.OutServiceDate)
                sSQL = sSQL & ", [YearFirstRegistered] = " & .YearFirstRegistered
                sSQL = sSQL & ", [GCM] = " & .GCM
                sSQL = sSQL & ", [GVM] = " & .GVM
                sSQL = sSQL & ", [YearManufacture] = " & .YearManufacture
                sSQL = sSQL & ", [Tare] = " & .Tare
                sSQL = sSQL & ", [FuelTypeID] = " & .FuelTypeID
                sSQL = sSQL & ", [AccessoryEquipment] = " & typConnection.dbcConnector.Str2SQL(.AccessoryEquipment)
                sSQL = sSQL & ", [PalletCapacity] = " & .PalletCapacity
                sSQL = sSQL & ", [OwningBranchID] = " & .OwningBranchID
                sSQL = sSQL & ", [OperatingBranchID] = " & .OperatingBranchID
                sSQL = sSQL & ", [FuelCapacity] = " & .FuelCapacity
                sSQL = sSQL & ", [ChassisNo] = " & typConnection.dbcConnector.Str2SQL(.ChassisNo)
                sSQL = sSQL & ", [BodySizeInternalLength] = " & .BodySizeInternalLength
                sSQL = sSQL & ", [BodySizeInternaHeight] = " & .BodySizeInternaHeight
                sSQL = sSQL & ", [BodySizeInternaWidth] = " & .BodySizeInternaWidth
                sSQL = sSQL & ", [CubicCapacity] = " & .CubicCapacity
                sSQL = sSQL & ", [WeightCapacity] = " & .WeightCapacity
                sSQL = sSQL & ", [LitreCapacity] = " & .LitreCapacity
                sSQL = sSQL & ", [EngineMakeID] = " & .EngineMakeID
                sSQL = sSQL & ", [EngineNoOnBlock] = " & typConnection.dbcConnector.Str2SQL(.EngineNoOnBlock)
                sSQL = sSQL & ", [EngineModelSeries] = " & typConnection.dbcConnector.Str2SQL(.EngineModelSeries)
                sSQL = sSQL & ", [HorsePower] = " & .HorsePower
                sSQL = sSQL & ", [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL = sSQL & ", [PurchasePrice] = " & .PurchasePrice
                sSQL = sSQL & ", [GL_Location] = " & .GL_Location
                sSQL = sSQL & ", [GL_CostCentreID] = " & .GL_CostCentreID
                sSQL = sSQL & ", [GL_AccountID] = " & .GL_AccountID
                sSQL = sSQL & ", [RegistrationDueDate] = " & typConnection.dbcConnector.Date2SQL(.RegistrationDueDate)
                sSQL = sSQL & ", [TankLicenceNo] = " & typConnection.dbcConnector.Str2SQL(.TankLicenceNo)
                sSQL = sSQL & ", [TankLicenceDueDate] = " & typConnection.dbcConnector.Date2SQL(.TankLicenceDueDate)
                sSQL = sSQL & ", [SaleDate] = " & typConnection.dbcConnector.Date2SQL(.SaleDate)
                sSQL = sSQL & ", [SalePrice] = " & .SalePrice
                sSQL = sSQL & ", [InsuranceDueDate] = " & typConnection.dbcConnector.Date2SQL(.InsuranceDueDate)
                sSQL = sSQL & ", [InsuranceCompanyID] = " & .InsuranceCompanyID
                sSQL = sSQL & ", [InsuranceValue] = " & .InsuranceValue
                sSQL = sSQL & ", [PolicyNo] = " & typConnection.dbcConnector.Str2SQL(.PolicyNo)
                sSQL = sSQL & ", [OwnerTypeID] = " & .OwnerTypeID
                sSQL = sSQL & ", [OwnerID] = " & .OwnerID
                sSQL = sSQL & ", [OperatingDepotID] = " & .OperatingDepotID
                sSQL = sSQL & ", [LicenseTypeRequiredID] = " & .LicenseTypeRequiredID
                ' LastUpdated uses the database server's clock, not the client machine's.
                sSQL = sSQL & ", [LastUpdated] = GETDATE() "
                ' UpdatedByID comes from the handler's current user, not from any value on the
                ' entity.
                sSQL = sSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", [CommodityID] = " & .CommodityID
                sSQL = sSQL & ", [UserDef1ID] = " & .UserDef1ID
                sSQL = sSQL & ", [UserDef2ID] = " & .UserDef2ID
                sSQL = sSQL & ", [UserDef3ID] = " & .UserDef3ID
                sSQL = sSQL & ", [SleeperEquiped] = " & CInt(.SleeperEquiped)
                sSQL = sSQL & ", [FleetGroupID] = " & .FleetGroupID
                sSQL = sSQL & ", [FleetVehicleNo] = " & typConnection.dbcConnector.Str2SQL(.FleetVehicleNo)
                sSQL = sSQL & ", [SalesAreaID] = " & .SalesAreaID
                sSQL = sSQL & ", [GPSUnit] = " & typConnection.dbcConnector.Str2SQL(.GPSUnit)
                sSQL = sSQL & ", [GPSSystemID] = " & .GPSSystemID
                sSQL = sSQL & ", [NHVRAccreditationFlag] = " & CInt(.NHVRAccreditationFlag)
                sSQL = sSQL & ", [LabelNo] = " & typConnection.dbcConnector.Str2SQL(.LabelNo)
                sSQL = sSQL & ", [CertOfFitnessDate] = " & typConnection.dbcConnector.Date2SQL(.CertOfFitnessDate)
                sSQL = sSQL & ", [MaintenanceFlag] = " & CInt(.MaintenanceFlag)
                sSQL = sSQL & ", [MaintenanceEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceEntryDate)
                sSQL = sSQL & ", [MaintenanceExitDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceExitDate)
                sSQL = sSQL & ", [MassFlag] = " & CInt(.MassFlag)
                sSQL = sSQL & ", [MassEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MassEntryDate)
                sSQL = sSQL & ", [MassExitDate] = " & typConnection.dbcConnector.Date2SQL(.MassExitDate)
                sSQL = sSQL & ", [ServiceDueDate] = " & typConnection.dbcConnector.Date2SQL(.ServiceDueDate)
                sSQL = sSQL & ", [HydrostaticTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.HydrostaticTestingDueDate)
                sSQL = sSQL & ", [VentValveTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.VentValveTestingDueDate)
                sSQL = sSQL & ", [ExternalVehicleID] = " & typConnection.dbcConnector.Str2SQL(.ExternalVehicleID)
                sSQL = sSQL & ", [CustomerFleet] = " & .CustomerFleet
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' Only .ID decides which row changes, so the entity must have been loaded or
                ' inserted first to carry the right ID.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Matches GetSQL_Update_Fleet except that it omits the three language-dependent text columns.
    ''' Their base values stay as they are while Update_Fleet_ML stores the current language's
    ''' texts. A new non-language column must be added to both update statements, or one of the two
    ''' UpdateFleet paths will not save it.
    ''' </summary>
    Public Shared Function GetSQL_Update_Fleet_NonML(ByVal typFleet As cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFleet
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET "
                sSQL = sSQL & "  [VehicleTypeID] = " & .VehicleTypeID
                sSQL = sSQL & ", [VehicleMakeID] = " & .VehicleMakeID
                sSQL = sSQL & ", [VehicleModelID] = " & .VehicleModelID
                sSQL = sSQL & ", [FleetStatusID] = " & .FleetStatusID
                sSQL = sSQL & ", [RegistrationNo] = " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL = sSQL & ", [RegisteredStateID] = " & .RegisteredStateID
                sSQL = sSQL & ", [InServiceDate] = " & typConnection.dbcConnector.Date2SQL(.InServiceDate)
                sSQL = sSQL & ", [OutServiceDate] = " & typConnection.dbcConnector.Date2SQL(.OutServiceDate)
                sSQL = sSQL & ", [YearFirstRegistered] = " & .YearFirstRegistered
                sSQL = sSQL & ", [GCM] = " & .GCM
                sSQL = sSQL & ", [GVM] = " & .GVM
                sSQL = sSQL & ", [YearManufacture] = " & .YearManufacture
                sSQL = sSQL & ", [Tare] = " & .Tare
                sSQL = sSQL & ", [FuelTypeID] = " & .FuelTypeID
                sSQL = sSQL & ", [PalletCapacity] = " & .PalletCapacity
                sSQL = sSQL & ", [OwningBranchID] = " & .OwningBranchID
                sSQL = sSQL & ", [OperatingBranchID] = " & .OperatingBranchID
                sSQL = sSQL & ", [FuelCapacity] = " & .FuelCapacity
                sSQL = sSQL & ", [ChassisNo] = " & typConnection.dbcConnector.Str2SQL(.ChassisNo)
                sSQL = sSQL & ", [BodySizeInternalLength] = " & .BodySizeInternalLength
                sSQL = sSQL & ", [BodySizeInternaHeight] = " & .BodySizeInternaHeight
                sSQL = sSQL & ", [BodySizeInternaWidth] = " & .BodySizeInternaWidth
                sSQL = sSQL & ", [CubicCapacity] = " & .CubicCapacity
                sSQL = sSQL & ", [WeightCapacity] = " & .WeightCapacity
                sSQL = sSQL & ", [LitreCapacity] = " & .LitreCapacity
                sSQL = sSQL & ", [EngineMakeID] = " & .EngineMakeID
                sSQL = sSQL & ", [EngineNoOnBlock] = " & typConnection.dbcConnector.Str2SQL(.EngineNoOnBlock)
                sSQL = sSQL & ", [HorsePower] = " & .HorsePower
                sSQL = sSQL & ", [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL = sSQL & ", [PurchasePrice] = " & .PurchasePrice
                sSQL = sSQL & ", [GL_Location] = " & .GL_Location
                sSQL = sSQL & ", [GL_CostCentreID] = " & .GL_CostCentreID
                sSQL = sSQL & ", [GL_AccountID] = " & .GL_AccountID
                sSQL = sSQL & ", [RegistrationDueDate] = " & typConnection.dbcConnector.Date2SQL(.RegistrationDueDate)
                sSQL = sSQL & ", [TankLicenceNo] = " & typConnection.dbcConnector.Str2SQL(.TankLicenceNo)
                sSQL = sSQL & ", [TankLicenceDueDate] = " & typConnection.dbcConnector.Date2SQL(.TankLicenceDueDate)
                sSQL = sSQL & ", [SaleDate] = " & typConnection.dbcConnector.Date2SQL(.SaleDate)
                sSQL = sSQL & ", [SalePrice] = " & .SalePrice
                sSQL = sSQL & ", [InsuranceDueDate] = " & typConnection.dbcConnector.Date2SQL(.InsuranceDueDate)
                sSQL = sSQL & ", [InsuranceCompanyID] = " & .InsuranceCompanyID
                sSQL = sSQL & ", [InsuranceValue] = " & .InsuranceValue
                sSQL = sSQL & ", [PolicyNo] = " & typConnection.dbcConnector.Str2SQL(.PolicyNo)
                sSQL = sSQL & ", [OwnerTypeID] = " & .OwnerTypeID
                sSQL = sSQL & ", [OwnerID] = " & .OwnerID
                sSQL = sSQL & ", [OperatingDepotID] = " & .OperatingDepotID
                sSQL = sSQL & ", [LicenseTypeRequiredID] = " & .LicenseTypeRequiredID
                sSQL = sSQL & ", [LastUpdated] = GETDATE() "
                sSQL = sSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", [CommodityID] = " & .CommodityID
                sSQL = sSQL & ", [UserDef1ID] = " & .UserDef1ID
                sSQL = sSQL & ", [UserDef2ID] = " & .UserDef2ID
                sSQL = sSQL & ", [UserDef3ID] = " & .UserDef3ID
                sSQL = sSQL & ", [SleeperEquiped] = " & CInt(.SleeperEquiped)
                sSQL = sSQL & ", [FleetGroupID] = " & .FleetGroupID
                sSQL = sSQL & ", [FleetVehicleNo] = " & typConnection.dbcConnector.Str2SQL(.FleetVehicleNo)
                sSQL = sSQL & ", [SalesAreaID] = " & .SalesAreaID
                sSQL = sSQL & ", [GPSUnit] = " & typConnection.dbcConnector.Str2SQL(.GPSUnit)
                sSQL = sSQL & ", [GPSSystemID] = " & .GPSSystemID
                sSQL = sSQL & ", [NHVRAccreditationFlag] = " & CInt(.NHVRAccreditationFlag)
                sSQL = sSQL & ", [LabelNo] = " & typConnection.dbcConnector.Str2SQL(.LabelNo)
                sSQL = sSQL & ", [CertOfFitnessDate] = " & typConnection.dbcConnector.Date2SQL(.CertOfFitnessDate)
                sSQL = sSQL & ", [MaintenanceFlag] = " & CInt(.MaintenanceFlag)
                sSQL = sSQL & ", [MaintenanceEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceEntryDate)
                sSQL = sSQL & ", [MaintenanceExitDate] = " & typConnection.dbcConnector.Date2SQL(.MaintenanceExitDate)
                sSQL = sSQL & ", [MassFlag] = " & CInt(.MassFlag)
                sSQL = sSQL & ", [MassEntryDate] = " & typConnection.dbcConnector.Date2SQL(.MassEntryDate)
                sSQL = sSQL & ", [MassExitDate] = " & typConnection.dbcConnector.Date2SQL(.MassExitDate)
                sSQL = sSQL & ", [ServiceDueDate] = " & typConnection.dbcConnector.Date2SQL(.ServiceDueDate)
                sSQL = sSQL & ", [HydrostaticTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.HydrostaticTestingDueDate)
                sSQL = sSQL & ", [VentValveTestingDueDate] = " & typConnection.dbcConnector.Date2SQL(.VentValveTestingDueDate)
                sSQL = sSQL & ", [ExternalVehicleID] = " & typConnection.dbcConnector.Str2SQL(.ExternalVehicleID)
                sSQL = sSQL & ", [CustomerFleet] = " & .CustomerFleet
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetSQL_Insert_Fleet(ByVal typFleet As cls_Fleet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFleet
                sSQL = " INSERT INTO [Fleet] "
                sSQL &= " ( "
                sSQL &= "  [FleetNo] "
                sSQL &= ", [VehicleTypeID] "
                sSQL &= ", [VehicleMakeID] "
                sSQL &= ", [VehicleModelID] "
                sSQL &= ", [FleetStatusID] "
                sSQL &= ", [RegistrationNo] "
                sSQL &= ", [RegisteredStateID] "
                sSQL &= ", [InServiceDate] "
                sSQL &= ", [OutServiceDate] "
                sSQL &= ", [YearFirstRegistered] "
                sSQL &= ", [GCM] "
                sSQL &= ", [GVM] "
                sSQL &= ", [YearManufacture] "
                sSQL &= ", [Tare] "
                sSQL &= ", [FuelTypeID] "
                sSQL &= ", [AccessoryEquipment] "
                sSQL &= ", [PalletCapacity] "
                sSQL &= ", [LastOdometerReading] "
                sSQL &= ", [OdometerIndicated] "
                sSQL &= ", [OdometerActual] "
                sSQL &= ", [OdometerReadingTypeID] "
                sSQL &= ", [AverageKM] "
                sSQL &= ", [OwningBranchID] "
                sSQL &= ", [OperatingBranchID] "
                sSQL &= ", [FuelCapacity] "
                sSQL &= ", [ChassisNo] "
                sSQL &= ", [BodySizeInternalLength] "
                sSQL &= ", [BodySizeInternaHeight] "
                sSQL &= ", [BodySizeInternaWidth] "
                sSQL &= ", [CubicCapacity] "
                sSQL &= ", [WeightCapacity] "
                sSQL &= ", [LitreCapacity] "
                sSQL &= ", [EngineMakeID] "
                sSQL &= ", [EngineNoOnBlock] "
                sSQL &= ", [EngineModelSeries] "
                sSQL &= ", [HorsePower] "
                sSQL &= ", [OpeningIndicatedOdometer] "
                sSQL &= ", [OpeningActualOdometer] "
                sSQL &= ", [PurchaseDate] "
                sSQL &= ", [PurchasePrice] "
                sSQL &= ", [GL_Location] "
                sSQL &= ", [GL_CostCentreID] "
                sSQL &= ", [GL_AccountID] "
                sSQL &= ", [RegistrationDueDate] "
                sSQL &= ", [TankLicenceNo] "
                sSQL &= ", [TankLicenceDueDate] "
                sSQL &= ", [SaleDate] "
                sSQL &= ", [SalePrice] "
                sSQL &= ", [InsuranceDueDate] "
                sSQL &= ", [InsuranceCompanyID] "
                sSQL &= ", [InsuranceValue] "
                sSQL &= ", [PolicyNo] "
                sSQL &= ", [OwnerTypeID] "
                sSQL &= ", [OwnerID] "
                sSQL &= ", [OperatingDepotID] "
                sSQL &= ", [LicenseTypeRequiredID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [CommodityID] "
                sSQL &= ", [UserDef1ID] "
                sSQL &= ", [UserDef2ID] "
                sSQL &= ", [UserDef3ID] "
                sSQL &= ", [AverageKMLitre] "
                sSQL &= ", [SleeperEquiped] "
                sSQL &= ", [FleetGroupID] "
                sSQL &= ", [FleetVehicleNo] "
                sSQL &= ", [SalesAreaID] "
                sSQL &= ", [GPSUnit] "
                sSQL &= ", [GPSSystemID] "
                sSQL &= ", [NHVRAccreditationFlag] "
                sSQL &= ", [LabelNo] "
                sSQL &= ", [CertOfFitnessDate] "
                sSQL &= ", [MaintenanceFlag] "
                sSQL &= ", [MaintenanceEntryDate] "
                sSQL &= ", [MaintenanceExitDate] "
                sSQL &= ", [MassFlag] "
                sSQL &= ", [MassEntryDate] "
                sSQL &= ", [MassExitDate] "
                sSQL &= ", [ServiceDueDate] "
                sSQL &= ", [HydrostaticTestingDueDate] "
                sSQL &= ", [VentValveTestingDueDate] "
                ' ExternalVehicleID is not in this list. In this class it is written only by
                ' the two update statements.
                sSQL &= ", [CustomerFleet] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' @FleetNo exists only in the batch InsertFleet builds. Using this branch anywhere
                ' else needs the same DECLARE and SET in front of it.
                If typFleet._AutoNumber Then
                    sSQL &= "  @FleetNo "
                Else
                    sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.FleetNo)
                End If

                sSQL &= ", " & .VehicleTypeID
                sSQL &= ", " & .VehicleMakeID
                sSQL &= ", " & .VehicleModelID
                sSQL &= ", " & .FleetStatusID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL &= ", " & .RegisteredStateID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.InServiceDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.OutServiceDate)
                sSQL &= ", " & .YearFirstRegistered
                sSQL &= ", " & .GCM
                sSQL &= ", " & .GVM
                sSQL &= ", " & .YearManufacture
                sSQL &= ", " & .Tare
                sSQL &= ", " & .FuelTypeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccessoryEquipment)
                sSQL &= ", " & .PalletCapacity
                ' The current odometer columns are set here on insert and later only by
                ' GetSQL_UpdateFleetOdo; neither full update touches them.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastOdometerReading)
                sSQL &= ", " & .OdometerIndicated
                sSQL &= ", " & .OdometerActual
                sSQL &= ", " & .OdometerReadingTypeID
                sSQL &= ", " & .AverageKM
                sSQL &= ", " & .OwningBranchID
                sSQL &= ", " & .OperatingBranchID
                sSQL &= ", " & .FuelCapacity
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ChassisNo)
                sSQL &= ", " & .BodySizeInternalLength
                sSQL &= ", " & .BodySizeInternaHeight
                sSQL &= ", " & .BodySizeInternaWidth
                sSQL &= ", " & .CubicCapacity
                sSQL &= ", " & .WeightCapacity
                sSQL &= ", " & .LitreCapacity
                sSQL &= ", " & .EngineMakeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EngineNoOnBlock)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EngineModelSeries)
                sSQL &= ", " & .HorsePower
                ' The opening odometer values are written only on insert. Neither update statement
                ' changes them, so they stay consistent with the offset PopulateOdometer stored in
                ' TMS_Odometer.
                sSQL &= ", " & .OpeningIndicatedOdometer
                sSQL &= ", " & .OpeningActualOdometer
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", " & .PurchasePrice
                sSQL &= ", " & .GL_Location
                sSQL &= ", " & .GL_CostCentreID
                sSQL &= ", " & .GL_AccountID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.RegistrationDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TankLicenceNo)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TankLicenceDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.SaleDate)
                sSQL &= ", " & .SalePrice
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.InsuranceDueDate)
                sSQL &= ", " & .InsuranceCompanyID
                sSQL &= ", " & .InsuranceValue
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PolicyNo)
                sSQL &= ", " & .OwnerTypeID
                sSQL &= ", " & .OwnerID
                sSQL &= ", " & .OperatingDepotID
                sSQL &= ", " & .LicenseTypeRequiredID
                sSQL &= ", GETDATE() "
                ' In order, the four values are LastUpdated, UpdatedByID, CreatedDate and
                ' CreatedByID. A new row therefore has UpdatedByID 0, while the current user is
                ' recorded as creator.
                sSQL &= ", 0 "
                sSQL &= ", GETDATE() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .CommodityID
                sSQL &= ", " & .UserDef1ID
                sSQL &= ", " & .UserDef2ID
                sSQL &= ", " & .UserDef3ID
                sSQL &= ", " & .AverageKMLitre
                sSQL &= ", " & CInt(.SleeperEquiped)
                sSQL &= ", " & .FleetGroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FleetVehicleNo)
                sSQL &= ", " & .SalesAreaID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSUnit)
                sSQL &= ", " & .GPSSystemID
                sSQL &= ", " & CInt(.NHVRAccreditationFlag)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LabelNo)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CertOfFitnessDate)
                sSQL &= ", " & CInt(.MaintenanceFlag)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MaintenanceEntryDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MaintenanceExitDate)
                sSQL &= ", " & CInt(.MassFlag)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MassEntryDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MassExitDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ServiceDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.HydrostaticTestingDueDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.VentValveTestingDueDate)
                sSQL &= ", " & .CustomerFleet
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Updates the Fleet table with Odometer readings
    ''' </summary>
    ''' <param name="typOdometerReading"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' INPUT: The odometer reading to be inserted
    ''' PROCESSING: Generates the SQL to update the Fleet table with the new odometer readings
    ''' OUTPUT: String to be run on the database
    ''' </remarks>
    Public Shared Function GetSQL_UpdateFleetOdo(ByVal typOdometerReading As cls_TMS_OdometerReading, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Copies a reading's indicated and actual kilometres, type and read date onto the Fleet
        ' row whose ID is FleetID. That reading becomes the fleet's latest one whether or not it
        ' is newer than the one already stored. Averages are not recomputed here; the two
        ' GetSQL_Update_FleetAverage methods build those statements separately.
        Dim sSQL As String = ""
        Try
            With typOdometerReading
                sSQL = " UPDATE [Fleet] "
                sSQL &= " SET "
                sSQL &= " OdometerIndicated = " & typOdometerReading.IndicatedOdomKms
                sSQL &= ", OdometerActual = " & typOdometerReading.ActualOdomKms
                sSQL &= ", OdometerReadingTypeID = " & typOdometerReading.TypeID
                sSQL &= ", LastOdometerReading = " & typConnection.dbcConnector.Date2SQL(typOdometerReading.ReadDate)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .FleetID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Updates the Average KM for the defined Fleet vehicle
    ''' </summary>
    ''' <param name="lFleetID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Pulls in the NUM_ODOMETER_READINGS client pref if it exists
    ''' and uses the value as the number of readings in the TOP clause if it does.
    ''' It defaults to 2 if not.
    ''' </remarks>
    Public Shared Function GetSQL_Update_FleetAverageKM(ByVal lFleetID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Averages kilometres per day over the newest lNumOdometers confirmed readings of one
        ' fleet. The result is the highest actual reading minus the lowest, divided by the days
        ' between the earliest and latest read dates, with 0 days treated as 1. For example, two
        ' readings of 10,000 and 10,600 km three days apart give 600 / 3 = 200, and the same
        ' readings on a single day give 600. One reading gives 0. With no confirmed readings the
        ' inner join yields no row, and AverageKM is left unchanged.
        Dim sSQL As String = ""
        Try
            Dim lNumOdometers As Integer
            lNumOdometers = DBStructure.clsClientPreferences.GetClientPrefDefaultID("NUM_ODOMETER_READINGS", typConnection)
            If lNumOdometers = 0 Then
                lNumOdometers = 2
            End If

            sSQL = " UPDATE [Fleet] " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " AverageKM = Averages.AverageKM " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   Fleet " & vbNewLine
            sSQL &= " INNER JOIN ( " & vbNewLine
            sSQL &= "       SELECT " & vbNewLine
            ' DATEDIFF(dd, ...) counts day boundaries crossed, not full 24-hour periods. Readings
            ' at 23:00 and at 01:00 the next day therefore count as 1 day.
            sSQL &= "           (MAX(Lines.ActualOdomKMs) - MIN(Lines.ActualOdomKMs)) / CASE WHEN (DATEDIFF(dd, MIN(Lines.ReadDate), MAX(Lines.ReadDate))) = 0 THEN 1 ELSE (DATEDIFF(dd, MIN(Lines.ReadDate), MAX(Lines.ReadDate))) END AS AverageKM " & vbNewLine
            sSQL &= "         , Fleet.ID AS FleetID" & vbNewLine
            sSQL &= "       FROM Fleet " & vbNewLine
            sSQL &= "       INNER JOIN ( " & vbNewLine
            ' lNumOdometers goes into TOP as a number, and readings are taken newest first by
            ' ReadDate. The window of readings moves forward as new readings arrive.
            sSQL &= "           SELECT TOP " & lNumOdometers & " ActualOdomKMs, ReadDate, FleetID FROM TMS_OdometerReading WHERE FleetID = " & lFleetID & " AND [Confirmed] = 1 ORDER BY ReadDate DESC" & vbNewLine
            sSQL &= "        ) AS Lines ON Lines.FleetID = Fleet.ID " & vbNewLine
            ' No line break follows this WHERE, but the leading spaces of the GROUP BY literal
            ' keep the two clauses apart.
            sSQL &= "        WHERE [ID] = " & lFleetID
            sSQL &= "        GROUP BY Fleet.ID" & vbNewLine
            sSQL &= " ) AS Averages ON Averages.FleetID = Fleet.ID "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Works out kilometres per litre for one fleet. The distance is the highest minus the lowest
    ''' actual reading among the readings linked to the newest lNumOdometers fuel transactions that
    ''' have non-zero litres. That distance is divided by the litres of the single most recent such
    ''' transaction and rounded to two places. For example, readings of 50,000 and 50,800 km with a
    ''' last fill of 80 litres give 800 / 80 = 10.00. With no such transactions the inner join is
    ''' empty and AverageKMLitre keeps its value.
    ''' </summary>
    Public Shared Function GetSQL_Update_FleetAverageKMPerLitre(ByVal lFleetID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lNumOdometers As Integer
            lNumOdometers = DBStructure.clsClientPreferences.GetClientPrefDefaultID("NUM_ODOMETER_READINGS", typConnection)
            If lNumOdometers = 0 Then
                lNumOdometers = 2
            End If

            sSQL = " UPDATE [Fleet] " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " AverageKMLitre = Averages.AverageKMLitre " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= "   Fleet " & vbNewLine
            sSQL &= " INNER JOIN ( " & vbNewLine
            sSQL &= "       SELECT " & vbNewLine
            ' The SUM wraps a TOP 1 subquery, so it totals a single row's litres. The Litres <> 0
            ' filter keeps that divisor from being zero.
            sSQL &= "           ROUND((MAX(Lines.ActualOdomKMs) - MIN(Lines.ActualOdomKMs)) / (SELECT SUM(Litres) FROM (SELECT TOP 1 Litres FROM TMS_FuelTransaction WHERE FleetID = " & lFleetID & " AND Litres <> 0 "
            sSQL &= "           ORDER BY TransDate DESC) AS SubLines), 2) AS AverageKMLitre" & vbNewLine
            sSQL &= "         , Fleet.ID AS FleetID" & vbNewLine
            sSQL &= "       FROM Fleet " & vbNewLine
            sSQL &= "       INNER JOIN ( " & vbNewLine
            ' TOP counts joined transaction-and-reading rows ordered by TransDate newest first,
            ' and MAX and MIN over these rows give the distance.
            sSQL &= "           SELECT TOP " & lNumOdometers & " TMS_OdometerReading.ActualOdomKms, TMS_FuelTransaction.TransDate, TMS_FuelTransaction.FleetID, TMS_FuelTransaction.ID " & vbNewLine
            sSQL &= "           FROM TMS_FuelTransaction " & vbNewLine
            ' The reading type for fuel transactions is resolved through clsParamVar.GetID from
            ' the ODOMETER_READ_TYPE parameters. Only readings of that type, matched to a
            ' transaction on ReferenceID, add kilometres.
            sSQL &= "           INNER JOIN TMS_OdometerReading ON TMS_OdometerReading.ReferenceID = TMS_FuelTransaction.ID AND TMS_OdometerReading.TypeID = " & DBStructure.clsParamVar.GetID(typConnection, "ODOMETER_READ_TYPE", eOdomReadingType.FuelTransaction, LANTAVIA.Enums.ReturnTypes.NumField1, False) & vbNewLine
            sSQL &= "           WHERE TMS_FuelTransaction.FleetID = " & lFleetID & " AND Litres <> 0 " & vbNewLine
            sSQL &= "           ORDER BY TransDate DESC " & vbNewLine
            sSQL &= "        ) AS Lines ON Lines.FleetID = Fleet.ID " & vbNewLine
            sSQL &= "        WHERE Fleet.[ID] = " & lFleetID
            sSQL &= "        GROUP BY Fleet.ID" & vbNewLine
            sSQL &= " ) AS Averages ON AVerages.FleetID = Fleet.ID "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Maps the enum value to a VEHICLE_STATUS parameter ID through clsParamVar.GetID and sets it
    ''' as FleetStatusID. The statement ends with a semicolon and a line break, so further
    ''' statements can be appended to the same batch. Status text on entities already loaded is not
    ''' refreshed.
    ''' </summary>
    Public Shared Function GetSQL_SetFleetStatus(ByVal lFleetID As Long, ByVal eStatus As eFleetStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lID As Long

            lID = DBStructure.clsParamVar.GetID(typConnection, "VEHICLE_STATUS", eStatus, LANTAVIA.Enums.ReturnTypes.NumField1, False)
            sSQL = " UPDATE [Fleet] SET [FleetStatusID] = " & lID & " WHERE [ID] = " & lFleetID & "; " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Resolves a fleet for iGetDetails by ID, by fleet number in sCode, or by registration number
    ''' in sDescription. All three ByRef values are filled only when exactly one row matches. Code
    ''' and description searches wrap the query in SELECT TOP 2, so two rows are enough to show the
    ''' match is ambiguous, which returns False. With sSearch1 = "1", results are limited to vehicle
    ''' types whose PrimeMoverFlag is Yes; ID searches ignore this. The handler's DatabaseObject is
    ''' used because the interface passes no connection object.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            If Not eSearch = eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("

            End If
            sSQL = sSQL & " SELECT "
            sSQL &= "  [Fleet].[ID], "
            sSQL &= chlHandler.GenerateMLFieldStatement("FleetNo", "Fleet", "Fleet_ML", "")


            ' PrimeMoverFlag is selected only when it will be filtered on, because the outer WHERE
            ' can name only columns the derived table exposes.
            If Not (eSearch = eSearchField.ID) And sSearch1 = "1" Then
                sSQL &= " TMS_VehicleType.PrimeMoverFlag, "
            End If

            sSQL &= " [RegistrationNo] "
            sSQL &= " FROM [Fleet] "
            sSQL &= " LEFT JOIN [Fleet_ML] ON [Fleet_ML].[FleetID] = [Fleet].[ID]"
            sSQL &= " AND [Fleet_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            If Not (eSearch = eSearchField.ID) And sSearch1 = "1" Then
                sSQL &= " LEFT JOIN TMS_VehicleType ON TMS_VehicleType.ID = Fleet.VehicleTypeID "
            End If
            Dim dstResults As DataSet
            ' ID searches have no derived table, so the column is qualified as [Fleet].[ID]. The
            ' other searches filter on the derived table's FleetNo and RegistrationNo columns.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [Fleet].[ID] = " & lID
            Else
                sSQL &= " ) As [Fleet] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " FleetNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = sSQL & " RegistrationNo = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                If (sSearch1 = "1") Then
                    sSQL = sSQL & " AND PrimeMoverFlag" & " = " & LANTAVIA.Enums.YesNoType.Yes
                End If
            End If

            dstResults = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstResults)
                Case LANTAVIA.Enums.TrueFalseErrorType.Failed
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    ' no records found
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' More than one row means the code or description is not unique. The ByRef
                    ' values are then left as the caller passed them.
                    If dstResults.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dstResults.Tables(0).Rows(0)("FleetNo")
                        sDescription = dstResults.Tables(0).Rows(0)("RegistrationNo")
                        lID = dstResults.Tables(0).Rows(0)("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' Exceptions here are reported with the exclamation style instead of the critical
            ' style used elsewhere in this class, and the method then falls through to False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the fleet's stored AverageKM, falling back to the vehicle type's AverageDistance
    ''' when AverageKM is 0. For example, AverageKM 0 on a vehicle type with AverageDistance 350
    ''' returns 350. The fleet is loaded through Populate_Fleet, so status fields are not fetched.
    ''' An exception leaves the result at its last assigned value, or 0 if none was assigned.
    ''' </summary>
    Public Shared Function GetAverageDistance(ByVal lFleetID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Double
        Dim typFleet As LANTAVIA.Entities.cls_Fleet
        Try
            Dim sSQL As String = ""
            sSQL = DBStructure.clsFleet.GetSQL_Fleet(" WHERE ID = " & lFleetID, typConnection)
            typFleet = clsFleet.Populate_Fleet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            GetAverageDistance = typFleet.AverageKM
            If GetAverageDistance = 0 Then
                ' A missing fleet loads as an empty entity, so this fallback runs with that
                ' entity's VehicleTypeID.
                GetAverageDistance = clsVehicleType.GetTMS_VehicleType(typFleet.VehicleTypeID, typConnection).AverageDistance
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
