' Reads, checks and writes warehouse bin locations in WMS_BinLocation. Their translated Code and
' Description live in WMS_BinLocation_ML, and their dangerous-goods, poison and allergen child
' lists are loaded and saved through helper classes. Inserts and updates write the header and then
' the three child lists in one transaction, which the method opens and ends itself unless the
' caller says it is already inside one. Every read builds its query with GetSQL_WMS_BinLocation
' and maps the rows with Populate_WMS_BinLocationList. An instance answers the AdvancedTextBox
' iGetDetails interface with filters set by its constructor, and ValidateProductBinLocation
' decides under configurable rules whether a product may go into a bin.
#Region "Imports"

Imports System.Data.Common
Imports System.Data.OleDb
Imports AdvancedTextBox
Imports AdvancedTextBox.clsAdvancedTextBox
Imports CentralHandlerLibrary
Imports CentralHandlerLibrary.clsCentralHandler
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports ManageParameters
Imports Multilingual.clsMultiLingualProcessor

#End Region

''' <summary>
''' Most members are Shared and take an IConnectionVars for database access and error reporting.
''' Only GetDetails uses instance state, because the interface hands it just a handler.
''' </summary>
Public Class clsBinLocation
    Implements iGetDetails

    ''' <summary>
    ''' When True, GetDetails adds a filter that leaves out bins of the WIP bin type.
    ''' </summary>
    Private _bExcludeWIP As Boolean
    ''' <summary>
    ''' Narrows GetDetails by PrincipalID. None adds no principal filter at all.
    ''' </summary>
    Private _eSystemType As e_SystemType = e_SystemType.None
    ''' <summary>
    ''' Shared cache of the WMS_GEN_DEFAULTS default values. It is filled on the first call to
    ''' ValidateProductBinLocation and reused by later calls rather than reloaded.
    ''' </summary>
    Private Shared _typWMSDefaults As clsDefaultValueVar

#Region "Constructor"

    ''' <summary>
    ''' Leaves WIP bins included and the system type at None, so GetDetails applies neither extra
    ''' filter.
    ''' </summary>
    Public Sub New()


    End Sub


    ''' <summary>
    ''' Stores the GetDetails filter options. typConnection is used only to report an error and is
    ''' not kept.
    ''' </summary>
    Public Sub New(bExcludeWIP As Boolean, typConnection As IConnectionVars,
                   Optional eSystemType As e_SystemType = e_SystemType.None)

        Try
            _bExcludeWIP = bExcludeWIP
            _eSystemType = eSystemType

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Insert/Update methods"

    ''' <summary>
    ''' Inserts a bin and its child lists. With bWithinTxn True the caller owns the transaction:
    ''' this method neither commits nor rolls back and only returns whether every step succeeded, so
    ''' the caller must roll back on False. With False it opens its own transaction, and on any
    ''' failed step it rolls back and reports the connector's last error.
    ''' </summary>
    Public Shared Function InsertBinLocation(
        typWMS_BinLocation As cls_WMS_BinLocation, typConnection As IConnectionVars, Optional bWithinTxn As Boolean = False) _
        As Boolean

        Try

            Dim sSQL As String = ""
            Dim bRetVal As Boolean = True

            If bWithinTxn = False Then
                ' Each later step runs only while bRetVal is still True, so the first failure
                ' skips the rest and falls through to the rollback.
                bRetVal = typConnection.dbcConnector.BeginTransaction
            End If

            If bRetVal Then
                ' When Code is blank this reports the problem and gives back an empty string
                ' instead of an INSERT.
                sSQL = GetSQL_Insert_WMS_BinLocation(typWMS_BinLocation, typConnection)
                bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bRetVal Then
                ' The child saves below use this ID to link their rows to the new bin. It is read
                ' right after the header insert, before any other statement runs on the
                ' connection.
                typWMS_BinLocation.ID = typConnection.dbcConnector.Identity
                ' Dangerous-goods classes, poisons and allergens are saved in this order on the
                ' same connector, so they fall inside the header's transaction and roll back with
                ' it.
                bRetVal = clsBinLocationDGClass.SaveDGClasses(typWMS_BinLocation, typConnection)
            End If

            If bRetVal Then
                bRetVal = clsBinLocationPoison.SaveBinLocationPoisons(typWMS_BinLocation, typConnection)
            End If

            If bRetVal Then
                bRetVal = clsBinLocationAllergen.SaveBinLocationAllergens(typWMS_BinLocation, typConnection)
            End If

            ' Only the method that opened the transaction ends it.
            If bWithinTxn = False Then
                ' Commit / rollback transaction
                If bRetVal Then
                    ' A failed commit also counts as failure and leads to the rollback below.
                    bRetVal = typConnection.dbcConnector.CommitTransaction
                End If

                If bRetVal = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                End If
            End If

            Return bRetVal

        Catch ex As Exception
            ' On an exception, only a transaction opened by this method is rolled back. A
            ' caller-owned one is left for the caller to end.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Updates a bin and saves its child lists again, with the same transaction ownership rule as
    ''' InsertBinLocation.
    ''' </summary>
    Public Shared Function UpdateBinLocation(typWMS_BinLocation As cls_WMS_BinLocation,
                                             typConnection As IConnectionVars, Optional bWIthinTxn As _
            Boolean = False) As Boolean

        Try

            Dim bRetVal As Boolean
            Dim sSQL As String


            ' Chooses which columns go to the main table. When languages are for display only, or
            ' the user works in the default language, Code and Description are written straight to
            ' WMS_BinLocation; otherwise they are left out here and written as translations below.
            ' Example: default language 1, current language 2 and display-only False select the
            ' NonML SQL and then the ML update.
            If sysInfo.MultiLingualDisplayOnly = True Or (typConnection.chlHandler.Language.DefaultLanguageID = _
            typConnection.chlHandler.Language.CurrentLanguageID) Then

                sSQL = GetSQL_Update_WMS_BinLocation(typWMS_BinLocation, typConnection)

            Else
                sSQL = GetSQL_Update_WMS_BinLocation_NonML(typWMS_BinLocation, typConnection)
            End If

            If bWIthinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bRetVal AndAlso (sysInfo.MultiLingualDisplayOnly = False And Not _
                (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID)) Then

                ' The condition is the exact negation of the one above, so the translation write
                ' happens only when the main-table SQL left Code and Description out.
                bRetVal = clsBinLocation_ML.Update_WMS_BinLocation_ML(typWMS_BinLocation, typConnection)

            End If

            If bRetVal Then
                bRetVal = clsBinLocationDGClass.SaveDGClasses(typWMS_BinLocation, typConnection)
            End If

            If bRetVal Then
                bRetVal = clsBinLocationPoison.SaveBinLocationPoisons(typWMS_BinLocation, typConnection)
            End If

            If bRetVal Then
                bRetVal = clsBinLocationAllergen.SaveBinLocationAllergens(typWMS_BinLocation, typConnection)
            End If

            ' When the caller owns the transaction, the result is returned as it is, with no
            ' commit or rollback.
            If bWIthinTxn = False Then
                If bRetVal Then
                    bRetVal = typConnection.dbcConnector.CommitTransaction()
                End If

                If bRetVal Then
                    Return True
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return False
                End If
            Else
                Return bRetVal
            End If

        Catch ex As Exception
            If bWIthinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
            Return False

        End Try


    End Function

#End Region

#Region "Get/Populate methods"

    ''' <summary>
    ''' Loads one bin by primary key. When nothing matches, the result is a newly constructed
    ''' cls_WMS_BinLocation rather than Nothing, so callers must test its fields instead of checking
    ''' for Nothing.
    ''' </summary>
    Public Shared Function GetWMS_BinLocation(lBinLocationID As Long, typConnection As IConnectionVars,
                                              Optional bHeaderOnly As Boolean = False) As cls_WMS_BinLocation

        Dim typWMS_BinLocation As New cls_WMS_BinLocation

        Try
            typWMS_BinLocation = GetWMS_BinLocation(" WHERE [ID] = " & lBinLocationID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return typWMS_BinLocation

    End Function

    ''' <summary>
    ''' Runs the shared SELECT with the caller's condition and keeps only the first row; any further
    ''' matches are dropped. The condition is applied to the outer derived table, so it must start
    ''' with WHERE and use the column names the inner select exposes.
    ''' </summary>
    Public Shared Function GetWMS_BinLocation(sCondition As String, typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_WMS_BinLocation

        Dim typWMS_BinLocation As cls_WMS_BinLocation
        Dim typWMS_BinLocationList As New List(Of cls_WMS_BinLocation)

        Try
            Dim sSQL As String = ""

            ' bGetTop1 is False, so the query returns every match even though only the first one
            ' is used.
            sSQL = GetSQL_WMS_BinLocation(typConnection, sCondition, False)

            typWMS_BinLocationList = Populate_WMS_BinLocationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If typWMS_BinLocationList.Count > 0 Then
                ' Unless bHeaderOnly is set, the allergen, dangerous-goods and poison lists are
                ' each filled by BinLocationID with a query of their own.
                If bHeaderOnly = False Then
                    typWMS_BinLocationList(0).Allergens = clsBinLocationAllergen.GetWMS_BinLocationAllergenList(
                        "WHERE BinLocationID = " & typWMS_BinLocationList(0).ID, typConnection)

                    typWMS_BinLocationList(0).DGClasses = clsBinLocationDGClass.GetWMS_BinLocationDGClassList(
                        "WHERE BinLocationID = " & typWMS_BinLocationList(0).ID, typConnection)

                    typWMS_BinLocationList(0).PoisonSchedules = clsBinLocationPoison.GetWMS_BinLocationPoisonList(
                        "WHERE BinLocationID = " & typWMS_BinLocationList(0).ID, typConnection)
                End If

                typWMS_BinLocation = typWMS_BinLocationList(0)

                Return typWMS_BinLocation
            Else
                Return New cls_WMS_BinLocation
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, so the caller gets an empty object, just as when
        ' nothing matches.
        Return New cls_WMS_BinLocation
    End Function

    ''' <summary>
    ''' Returns every bin matching sCondition as headers only; child lists are not loaded here. An
    ''' error gives an empty list, or, when a row fails to map, only the rows mapped before it.
    ''' </summary>
    Public Shared Function GetWMS_BinLocations(sCondition As String, typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False) As List(Of cls_WMS_BinLocation)

        Dim typWMS_BinLocationList As New List(Of cls_WMS_BinLocation)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_BinLocation(typConnection, sCondition, False)

            typWMS_BinLocationList = Populate_WMS_BinLocationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return typWMS_BinLocationList

    End Function

    ''' <summary>
    ''' Reports whether another bin in the warehouse already uses sCode. lExceptID lets an edit skip
    ''' the bin's own row, and the default of 0 compares against every bin. Any database error or
    ''' exception returns True, so a check that cannot run reads as a duplicate.
    ''' </summary>
    Public Shared Function IsExist_BinLocation(sCode As String, lWarehouseID As Long,
                                               typConnection As IConnectionVars, Optional lExceptID As Long = 0) As _
        Boolean

        Try
            Dim sSQL As String = ""
            Dim sConditions As String = ""

            ' The code passes through Str2SQL for quoting, while the numeric IDs are concatenated
            ' directly.
            sConditions = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sConditions &= " AND ID <> " & lExceptID
            sConditions &= " AND WarehouseID = " & lWarehouseID

            sSQL = GetSQL_WMS_BinLocation(typConnection, sConditions)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty gives True when there are no rows, so True maps to "does not exist"
            ' and False (rows found) maps to "exists".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reports whether another active bin in the warehouse sits at the same aisle, bay and height.
    ''' Inactive bins are ignored, so a position freed by deactivation can be reused. Errors return
    ''' True, as in IsExist_BinLocation.
    ''' </summary>
    Public Shared Function IsExist_BinPosition(iAisle As Integer, iBay As Integer, iHeight As Integer,
                                               lWarehouseID As Long, lExceptID As Long,
                                               typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim sConditions As String = ""

            sConditions = " WHERE "
            sConditions &= " Aisle = " & iAisle
            sConditions &= " AND Bay = " & iBay
            sConditions &= " AND Height = " & iHeight
            sConditions &= " AND ID <> " & lExceptID
            sConditions &= " AND WarehouseID = " & lWarehouseID
            sConditions &= " AND Active = " & 1

            sSQL = GetSQL_WMS_BinLocation(typConnection, sConditions)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reports whether the warehouse already has a WIP-type bin other than lExceptID. It queries
    ''' the base table directly, without the language join, because only the ID is needed, and it
    ''' treats errors as existing.
    ''' </summary>
    Public Shared Function IsExistWIPLocation(lWarehouseID As Long, lExceptID As Long,
                                              typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT TOP 1 ID FROM WMS_BinLocation "
            sSQL &= " WHERE WarehouseID =" & lWarehouseID
            ' The WIP type's ID is looked up through clsBinLocationTypeVar rather than written in,
            ' so it follows the configured bin types.
            sSQL &= " AND BinTypeID = " & clsBinLocationTypeVar.GetID(BinLocationType.WIP, typConnection)
            sSQL &= " AND ID <> " & lExceptID

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Maps each row of the first table to a cls_WMS_BinLocation. A dataset error is reported, and
    ''' an empty dataset gives an empty list; the result is never Nothing.
    ''' </summary>
    Public Shared Function Populate_WMS_BinLocationList(dtsDataset As DataSet, typConnection As IConnectionVars) _
        As List(Of cls_WMS_BinLocation)

        Dim typWMS_BinLocationList As New List(Of cls_WMS_BinLocation)

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_BinLocation As New cls_WMS_BinLocation
                        ' Only Code, Description and LastUpdated are guarded against NULL. A NULL
                        ' in any other column raises an exception, which the Catch reports, and
                        ' the list keeps only the rows mapped before that row.
                        typWMS_BinLocation.ID = dtrRow("ID")
                        typWMS_BinLocation.WarehouseID = dtrRow("WarehouseID")
                        typWMS_BinLocation.Code = dtrRow("Code").ToString
                        typWMS_BinLocation.Description = dtrRow("Description").ToString
                        typWMS_BinLocation.BinClassID = dtrRow("BinClassID")
                        typWMS_BinLocation.BinTypeID = dtrRow("BinTypeID")
                        typWMS_BinLocation.Aisle = dtrRow("Aisle")
                        typWMS_BinLocation.Bay = dtrRow("Bay")
                        typWMS_BinLocation.Height = dtrRow("Height")
                        typWMS_BinLocation.Length = dtrRow("Length")
                        typWMS_BinLocation.Width = dtrRow("Width")
                        typWMS_BinLocation.HeightDim = dtrRow("HeightDim")
                        typWMS_BinLocation.Weight = dtrRow("Weight")
                        typWMS_BinLocation.VolumeUse = dtrRow("VolumeUse")
                        typWMS_BinLocation.WeightUse = dtrRow("WeightUse")
                        typWMS_BinLocation.WHAreaID = dtrRow("WHAreaID")
                        typWMS_BinLocation.AccessRatingID = dtrRow("AccessRatingID")
                        typWMS_BinLocation.TemperatureZoneID = dtrRow("TemperatureZoneID")
                        typWMS_BinLocation.PrincipalID = dtrRow("PrincipalID")
                        typWMS_BinLocation.DGClassID = dtrRow("DGClassID")
                        typWMS_BinLocation.RMS_CarriageID = dtrRow("RMS_CarriageID")
                        typWMS_BinLocation.Active = dtrRow("Active")
                        ' A NULL LastUpdated leaves the property at its default value.
                        If IsDBNull(dtrRow("LastUpdated")) = False Then
                            typWMS_BinLocation.LastUpdated = dtrRow("LastUpdated")
                        End If
                        ' PickSequenceNo is read here, but only UpdateSequenceNumbers writes it;
                        ' the insert and update SQL leave it alone.
                        typWMS_BinLocation.PickSequenceNo = dtrRow("PickSequenceNo")

                        typWMS_BinLocation.QuantityUse = dtrRow("QuantityUse")
                        typWMS_BinLocation.StorageType = dtrRow("StorageType")
                        typWMS_BinLocation.PickfaceFlag = dtrRow("PickfaceFlag")

                        typWMS_BinLocationList.Add(typWMS_BinLocation)
                        dtrRow = Nothing
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return typWMS_BinLocationList

    End Function

    ''' <summary>
    ''' Picks one row by index from the mapped list. There is no Try here, so an lRow beyond the
    ''' mapped rows, including any index into an empty or failed dataset, raises an exception to the
    ''' caller.
    ''' </summary>
    Public Shared Function Populate_WMS_BinLocation(dtsDataset As DataSet, typConnection As IConnectionVars,
                                                    Optional lRow As Long = 0) _
        As cls_WMS_BinLocation

        Dim typWMS_BinLocation As cls_WMS_BinLocation
        Dim typWMS_BinLocationList As List(Of cls_WMS_BinLocation)

        typWMS_BinLocationList = Populate_WMS_BinLocationList(dtsDataset, typConnection)
        typWMS_BinLocation = typWMS_BinLocationList(lRow)

        Return typWMS_BinLocation

    End Function

#End Region

#Region "SQL methods"

    ''' <summary>
    ''' Builds the UPDATE that writes every editable column, including Code and Description, to the
    ''' main table. A blank Code is reported and gives an empty string. PickSequenceNo is not
    ''' written, and LastUpdated comes from the server's GetDate() rather than from the property.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_BinLocation(typWMS_BinLocation As cls_WMS_BinLocation,
                                                         typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_BinLocation
                'Do validation checks before building SQL statement. 
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                          "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Numeric and flag values are appended with default string conversion; only the
                ' two text columns go through Str2SQL for quoting.
                sSQL = " UPDATE [WMS_BinLocation] "
                sSQL &= " SET "
                sSQL &= "  [WarehouseID] = " & .WarehouseID
                sSQL &= ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [BinClassID] = " & .BinClassID
                sSQL &= ", [BinTypeID] = " & .BinTypeID
                sSQL &= ", [Aisle] = " & .Aisle
                sSQL &= ", [Bay] = " & .Bay
                sSQL &= ", [Height] = " & .Height
                sSQL &= ", [Length] = " & .Length
                sSQL &= ", [Width] = " & .Width
                sSQL &= ", [HeightDim] = " & .HeightDim
                sSQL &= ", [Weight] = " & .Weight
                sSQL &= ", [VolumeUse] = " & .VolumeUse
                sSQL &= ", [WeightUse] = " & .WeightUse
                sSQL &= ", [WHAreaID] = " & .WHAreaID
                sSQL &= ", [AccessRatingID] = " & .AccessRatingID
                sSQL &= ", [TemperatureZoneID] = " & .TemperatureZoneID
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [DGClassID] = " & .DGClassID
                sSQL &= ", [RMS_CarriageID] = " & .RMS_CarriageID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [QuantityUse] = " & .QuantityUse
                sSQL &= ", [StorageType] = " & .StorageType
                sSQL &= ", [PickfaceFlag] = " & .PickfaceFlag
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError with this method's
            ' name. A caller that runs the result therefore logs the failure instead of running a
            ' half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        Finally
            ' Finally assigns the result on every path, so the value returned is whatever sSQL
            ' holds when the Try ends.
            GetSQL_Update_WMS_BinLocation = sSQL
        End Try

    End Function
    ''' <summary>
    ''' Same as GetSQL_Update_WMS_BinLocation but without Code and Description. It is used when
    ''' UpdateBinLocation saves those two as translations in WMS_BinLocation_ML instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_BinLocation_NonML(typWMS_BinLocation As cls_WMS_BinLocation,
                                                               typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_BinLocation
                'Do validation checks before building SQL statement. 
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                          "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' This sets the in-memory object only; the stored LastUpdated comes from GetDate()
                ' in the SQL below.
                If IsDBNull(.LastUpdated) = True Then 'This code added in order to set LastUpdated field in database to current datetime here.
                    .LastUpdated = Date.Now()
                End If

                sSQL = " UPDATE [WMS_BinLocation] "
                sSQL &= " SET "
                sSQL &= "  [WarehouseID] = " & .WarehouseID
                sSQL &= ", [BinClassID] = " & .BinClassID
                sSQL &= ", [BinTypeID] = " & .BinTypeID
                sSQL &= ", [Aisle] = " & .Aisle
                sSQL &= ", [Bay] = " & .Bay
                sSQL &= ", [Height] = " & .Height
                sSQL &= ", [Length] = " & .Length
                sSQL &= ", [Width] = " & .Width
                sSQL &= ", [HeightDim] = " & .HeightDim
                sSQL &= ", [Weight] = " & .Weight
                sSQL &= ", [VolumeUse] = " & .VolumeUse
                sSQL &= ", [WeightUse] = " & .WeightUse
                sSQL &= ", [WHAreaID] = " & .WHAreaID
                sSQL &= ", [AccessRatingID] = " & .AccessRatingID
                sSQL &= ", [TemperatureZoneID] = " & .TemperatureZoneID
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [DGClassID] = " & .DGClassID
                sSQL &= ", [RMS_CarriageID] = " & .RMS_CarriageID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [QuantityUse] = " & .QuantityUse
                sSQL &= ", [StorageType] = " & .StorageType
                sSQL &= ", [PickfaceFlag] = " & .PickfaceFlag
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        Finally
            GetSQL_Update_WMS_BinLocation_NonML = sSQL
        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT for a new bin. The column list and the VALUES list must stay in the same
    ''' order, so a new column has to be added at the same position in both. ID and PickSequenceNo
    ''' are not supplied, so they take whatever the table gives them.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_BinLocation(typWMS_BinLocation As cls_WMS_BinLocation,
                                                         typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_BinLocation
                'Do validation checks before building SQL statement. 
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                              "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If IsDBNull(.LastUpdated) = True Then 'This code added in order to set LastUpdated field in database to current datetime here.
                    .LastUpdated = Date.Now()
                End If

                sSQL = " INSERT INTO [WMS_BinLocation] "
                sSQL &= " ( "
                sSQL &= "  [WarehouseID] "
                sSQL &= ", [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [BinClassID] "
                sSQL &= ", [BinTypeID] "
                sSQL &= ", [Aisle] "
                sSQL &= ", [Bay] "
                sSQL &= ", [Height] "
                sSQL &= ", [Length] "
                sSQL &= ", [Width] "
                sSQL &= ", [HeightDim] "
                sSQL &= ", [Weight] "
                sSQL &= ", [VolumeUse] "
                sSQL &= ", [WeightUse] "
                sSQL &= ", [WHAreaID] "
                sSQL &= ", [AccessRatingID] "
                sSQL &= ", [TemperatureZoneID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [DGClassID] "
                sSQL &= ", [RMS_CarriageID] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [QuantityUse] "
                sSQL &= ", [StorageType] "
                sSQL &= ", [PickfaceFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .WarehouseID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .BinClassID
                sSQL &= ", " & .BinTypeID
                sSQL &= ", " & .Aisle
                sSQL &= ", " & .Bay
                sSQL &= ", " & .Height
                sSQL &= ", " & .Length
                sSQL &= ", " & .Width
                sSQL &= ", " & .HeightDim
                sSQL &= ", " & .Weight
                sSQL &= ", " & .VolumeUse
                sSQL &= ", " & .WeightUse
                sSQL &= ", " & .WHAreaID
                sSQL &= ", " & .AccessRatingID
                sSQL &= ", " & .TemperatureZoneID
                sSQL &= ", " & .PrincipalID
                sSQL &= ", " & .DGClassID
                sSQL &= ", " & .RMS_CarriageID
                sSQL &= ", " & .Active
                ' LastUpdated is stamped by the server at insert time.
                sSQL &= ", GetDate() "
                sSQL &= ", " & .QuantityUse
                sSQL &= ", " & .StorageType
                sSQL &= ", " & .PickfaceFlag
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        Finally
            GetSQL_Insert_WMS_BinLocation = sSQL
        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT behind every read in this class. An inner query joins each bin to its
    ''' translation row for the current language, and the whole query is wrapped as a derived table
    ''' named [WMS_BinLocation] so sCondition can filter on the resolved Code and Description.
    ''' sCondition is appended as given and must carry its own WHERE.
    ''' </summary>
    Public Shared Function GetSQL_WMS_BinLocation(typConnection As IConnectionVars,
                                                  Optional sCondition As String = "", Optional bGetTop1 As Boolean = False) _
        As String

        Dim sSQL As String = ""

        Try

            sSQL = sSQL & " SELECT "

            ' When bGetTop1 is True the outer select is limited to two rows, which is enough to
            ' tell a single match from several.
            If bGetTop1 = True Then
                sSQL = sSQL & " TOP 2 "
            End If

            sSQL = sSQL & " * FROM ( "

            sSQL = sSQL & " SELECT  [WMS_BinLocation].[ID] AS [ID], "
            sSQL = sSQL & "  [WMS_BinLocation].[WarehouseID] as [WarehouseID] "
            ' No comma is placed after either field statement, so the column that follows relies
            ' on their text to supply the separator.
            sSQL = sSQL & ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "WMS_BinLocation",
                    "WMS_BinLocation_ML", "")
            sSQL = sSQL & typConnection.chlHandler.GenerateMLFieldStatement("Description", "WMS_BinLocation",
                    "WMS_BinLocation_ML", "")
            sSQL = sSQL & "  [BinClassID] "
            sSQL = sSQL & ", [BinTypeID] "
            sSQL = sSQL & ", [Aisle] "
            sSQL = sSQL & ", [Bay] "
            sSQL = sSQL & ", [Height] "
            sSQL = sSQL & ", [Length] "
            sSQL = sSQL & ", [Width] "
            sSQL = sSQL & ", [HeightDim] "
            sSQL = sSQL & ", [Weight] "
            sSQL = sSQL & ", [VolumeUse] "
            sSQL = sSQL & ", [WeightUse] "
            sSQL = sSQL & ", [WHAreaID] "
            sSQL = sSQL & ", [AccessRatingID] "
            sSQL = sSQL & ", [TemperatureZoneID] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [DGClassID] "
            sSQL = sSQL & ", [RMS_CarriageID] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [PickSequenceNo] "
            sSQL = sSQL & ", [QuantityUse] "
            sSQL = sSQL & ", [StorageType] "
            sSQL = sSQL & ", [PickfaceFlag] "

            sSQL = sSQL & " FROM [WMS_BinLocation] "

            sSQL = sSQL & " LEFT JOIN [WMS_BinLocation_ML] ON "
            sSQL = sSQL & " [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID]"

            ' On SQL Server the language filter sits in the join condition, so a bin with no row
            ' for the current language still appears with the ML side null. For other database
            ' types it sits in a WHERE that keeps rows with no ML match or with a match in the
            ' current language.
            If typConnection.dbcConnector.GetDatabaseType = "SQL Server" Then
                sSQL = sSQL & " AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            Else
                sSQL = sSQL & " WHERE [WMS_BinLocation_ML].[ID] IS NULL OR [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            End If

            sSQL = sSQL & ") AS [WMS_BinLocation] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        Finally
            GetSQL_WMS_BinLocation = sSQL
        End Try
    End Function

    ''' <summary>
    ''' Resolves a bin by ID, Code or Description and, on a single match, fills the ByRef ID, code
    ''' and description. sSearch1, when not empty, holds a warehouse ID; sSearch2 is either a
    ''' numeric bin type ID or a raw SQL condition appended as given. Returns False for no match,
    ''' more than one match or an error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               sSearch1 As String, sSearch2 As String, eSearch As eSearchField,
                               chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim sSQL As String = ""
            Dim dtsRecords As DataSet

            ' Searches other than by ID are wrapped in a TOP 2 derived table. This lets the outer
            ' WHERE use the resolved Code and Description, and a second row marks the match as
            ' ambiguous.
            If eSearch <> eSearchField.ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [WMS_BinLocation].[ID], "
            sSQL = sSQL & "  [WMS_BinLocation].[BinTypeID], "
            sSQL = sSQL & chlHandler.GenerateMLFieldStatement("Code", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSQL = sSQL & chlHandler.GenerateMLFieldStatement("Description", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            ' Cuts the last four characters off the text built so far, the tail of the Description
            ' field statement, before PrincipalID is added with its own leading comma.
            sSQL = sSQL.Substring(0, sSQL.Length - 4)
            sSQL = sSQL & ", WMS_BinLocation.PrincipalID "
            sSQL = sSQL & " FROM [WMS_BinLocation] "

            sSQL = sSQL & " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID]"

            ' Here the language filter always goes in the join condition, whatever the database
            ' type.
            sSQL = sSQL & " AND [WMS_BinLocation_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

            ' An ID search matches the key exactly and takes no other filters. The warehouse,
            ' type, principal and WIP filters apply only to Code and Description searches.
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [WMS_BinLocation].[ID] = " & lID
            Else
                If sSearch1 <> "" Then
                    ' Val turns a non-numeric sSearch1 into 0.
                    sSQL = sSQL & " WHERE WMS_BinLocation.WarehouseID = " & Val(sSearch1)
                End If
                sSQL = sSQL & " ) As [WMS_BinLocation] "
                sSQL = sSQL & " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = sSQL & " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                If sSearch2.Length > 0 Then
                    ' Example: sSearch2 "5" adds BinTypeID = 5, while "Active = 1" is appended
                    ' after AND unchanged.
                    If IsNumeric(sSearch2) Then
                        sSQL = sSQL & " AND BinTypeID = " & sSearch2
                    Else
                        sSQL = sSQL & " AND " & sSearch2
                    End If
                End If

                ' IMS keeps every bin whose PrincipalID is zero or more. Any other system type
                ' except None keeps bins with PrincipalID 0 or the principal returned for that
                ' system type.
                If _eSystemType <> e_SystemType.None Then
                    If _eSystemType = e_SystemType.IMS Then
                        sSQL = sSQL & " AND PrincipalID >= 0 "

                    Else
                        ' The interface supplies only a handler, so connection variables are built
                        ' from it for the helper call.
                        Dim typConnection As New clsConnectionVars With {.chlHandler = chlHandler}
                        sSQL = sSQL & " AND PrincipalID IN(0, " & WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, typConnection) & ")"

                    End If

                End If

                If _bExcludeWIP = True Then
                    ' The WIP type lookup gets a fuller connection object, with its connector,
                    ' multilingual processor and parameters all taken from the handler.
                    Dim typConnection As New clsConnectionVars
                    Dim prmParameters As New clsManageParameters
                    prmParameters.CentralHandler = chlHandler
                    typConnection.chlHandler = chlHandler
                    typConnection.dbcConnector = chlHandler.DatabaseObject
                    typConnection.mlpProcessor = chlHandler.MultiLingualObject
                    typConnection.prmParameters = prmParameters
                    sSQL = sSQL & " AND BinTypeID <> " & clsBinLocationTypeVar.GetID(BinLocationType.WIP, typConnection)
                End If
            End If

            dtsRecords = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsRecords)
                Case TrueFalseErrorType.Err
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           chlHandler.DatabaseObject.GetErrorException,
                                           MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows from the TOP 2 query mean the text matches more than one bin, so
                    ' nothing is filled in.
                    If dtsRecords.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dtsRecords.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsRecords.Tables(0).Rows(0).Item("Description")
                        lID = dtsRecords.Tables(0).Rows(0).Item("ID")

                        Return True
                    End If
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                   MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

    ''' <summary>
    ''' Writes pick sequence numbers from a view, always in a transaction it opens itself. Each row
    ''' updates every bin at that aisle and bay in the warehouse, whatever its height: a row with
    ''' Aisle 3, Bay 5 and PickSequenceNo 12 sets 12 on all bins at aisle 3, bay 5. The first failed
    ''' update stops the loop and rolls back every row.
    ''' </summary>
    Public Shared Function UpdateSequenceNumbers(lWarehouseID As Long, dtvLines As DataView,
                                                 typConnection As IConnectionVars) _
        As Boolean

        Dim bRetVal As Boolean

        Try

            Dim sSQL As String = ""

            bRetVal = typConnection.dbcConnector.BeginTransaction

            If bRetVal Then
                For Each drvRow As DataRowView In dtvLines

                    ' Values come from the view rows and are concatenated with default string
                    ' conversion.
                    sSQL = "UPDATE WMS_BinLocation SET PickSequenceNo = " & drvRow("PickSequenceNo")
                    sSQL &= " WHERE Aisle = " & drvRow("Aisle") & " AND Bay = " & drvRow("Bay")
                    sSQL = sSQL & " AND WarehouseID = " & lWarehouseID

                    bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bRetVal = False Then
                        Exit For
                    End If
                Next

            End If

            If bRetVal Then
                bRetVal = typConnection.dbcConnector.CommitTransaction
            End If

            If bRetVal = False Then
                ' Reached when the transaction failed to open, an update failed or the commit
                ' failed.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                         typConnection.dbcConnector.GetErrorException,
                                         MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
            bRetVal = False

        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Marks a bin inactive with a single statement and opens no transaction of its own; child
    ''' lists and other columns are untouched. Inactive bins no longer count in IsExist_BinPosition.
    ''' </summary>
    Public Shared Function MakeBinLocation_Inactive(lBinLocationID As Long,
                                                    typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try

            sSQL = " UPDATE WMS_BinLocation Set Active = 0 "
            sSQL = sSQL & " WHERE ID = " & lBinLocationID

            Return typConnection.dbcConnector.ExecSQL(sSQL)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates the bin coded DEFAULT for a warehouse, in its own transaction through
    ''' InsertBinLocation.
    ''' </summary>
    Public Shared Function SaveDefaultLocation(typWarehouse As cls_WMS_Warehouse, typConnection As IConnectionVars) _
        As Boolean

        Try

            Dim typWMS_BinLocation As New cls_WMS_BinLocation
            Dim lWHAreaID As Long
            Dim typDefaultValue As New clsDefaultValueVar(typConnection, "BIN_LOCATION")

            ' The warehouse is reloaded by Code to get its database ID, so the object passed in
            ' only needs a Code that is already saved. The reloaded copy replaces the parameter
            ' locally; the caller's variable is unchanged.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE Code = " & typConnection.dbcConnector.Str2SQL(typWarehouse.Code), True, False)
            lWHAreaID = clsWarehouseArea.GetDefaultWHArea(typWarehouse.ID, typConnection)

            typWMS_BinLocation.Code = "DEFAULT"
            typWMS_BinLocation.WarehouseID = typWarehouse.ID
            typWMS_BinLocation.Description = typWarehouse.Description
            ' Bin type and access rating come from the BIN_LOCATION default values; Val gives 0
            ' when a value is not numeric.
            typWMS_BinLocation.BinTypeID = Val(typDefaultValue.GetValue("DEFAULT_BINTYPE"))
            typWMS_BinLocation.StorageType = 1
            typWMS_BinLocation.Aisle = 99
            typWMS_BinLocation.Bay = 99
            typWMS_BinLocation.Height = 99
            typWMS_BinLocation.WHAreaID = lWHAreaID
            typWMS_BinLocation.AccessRatingID = Val(typDefaultValue.GetValue("DEFAULT_ACCESSRATING"))
            typWMS_BinLocation.Active = 1
            typWMS_BinLocation.LastUpdated = Now()

            ' Returns InsertBinLocation's result; a failure there has already been reported and
            ' rolled back inside it.
            Return InsertBinLocation(typWMS_BinLocation, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
            Return False


        End Try

    End Function

    ''' <summary>
    ''' Checks whether a product may be stored in a bin: dangerous-goods class first, then poisons,
    ''' then allergens, stopping at the first refusal. With bWarnOnly the user is asked, and any
    ''' answer except No lets the checks continue; without it a message is shown and False is
    ''' returned. Product and bin are loaded when not supplied and handed back through ByRef so the
    ''' caller can reuse them.
    ''' </summary>
    Public Shared Function ValidateProductBinLocation(lProductID As Long, lBinLocationID As Long,
                                                      bWarnOnly As Boolean,
                                                      typConnection As IConnectionVars,
                                                      Optional ByRef typProduct As cls_Product = Nothing,
                                                      Optional ByRef typBinLocation As cls_WMS_BinLocation = Nothing) _
        As Boolean

        Try
            Dim bValidatePoisonRestriction As Boolean = True
            Dim bValidateAllergenRestriction As Boolean = True
            Dim sMsg As String


            'Check if we need to restrict poisons/allergens/dg's in bin...
            If _typWMSDefaults Is Nothing Then
                _typWMSDefaults = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            End If

            ' A bin supplied by the caller must already carry its DG class, poison and allergen
            ' lists, as GetWMS_BinLocation loads them when bHeaderOnly is False.
            If typBinLocation Is Nothing Then typBinLocation = GetWMS_BinLocation(lBinLocationID, typConnection)

            ' Inventory adjustment and outstanding bins accept any product, so no further checks
            ' run for them.
            Select Case clsParamVar.GetEnum(typConnection, "WMS_BIN_LOCATION_TYPE", typBinLocation.BinTypeID)
                Case BinLocationType.Inventory_Adjustments, BinLocationType.Outstanding
                    Return True
            End Select

            ' A product supplied by the caller must already have Allergens and PoisonSchedules
            ' filled; only a product loaded here has them fetched.
            If typProduct Is Nothing Then
                typProduct = clsProduct.GetProduct(typConnection, lProductID, False, True)
                typProduct.Allergens =
                    clsProductAllergen.GetProductAllergenList(
                        "WHERE ProductID = " & typProduct.ID, typConnection)

                typProduct.PoisonSchedules = clsProductPoisonSchedule.GetProductPoisonScheduleList(
                    "WHERE ProductID = " & typProduct.ID, typConnection)
            End If

            'Check if Dg Class is stored...
            Dim lDGClass = typProduct.DGClassID

            ' The DG check passes when the product has no class (0 or less), when the bin lists
            ' that class among its DGClasses, or when the bin's own DGClassID equals it.
            If typProduct.DGClassID > 0 AndAlso
               typBinLocation.DGClasses.Where(Function(x) x.DGClassID = lDGClass).Count = 0 AndAlso
               typBinLocation.DGClassID <> lDGClass Then

                ' sMsg holds the class description looked up from the DG_CLASS parameters, for use
                ' in the message.
                sMsg = clsParamVar.GetValue(typConnection, "DG_CLASS", ReturnTypes.ID, typProduct.DGClassID,
                                            ReturnTypes.Description, False, False)

                If bWarnOnly Then
                    If typConnection.chlHandler.MLMsg_Handler("ValidateBinLocation_1",
                                                              MsgBoxStyle.Question + MsgBoxStyle.YesNo, {
                                                                  typBinLocation.Code, typProduct.Code, sMsg}) <>
                       MsgBoxResult.No Then
                    Else
                        Return False
                    End If
                Else
                    typConnection.chlHandler.MLMsg_Handler("ValidateBinLocation_2", MsgBoxStyle.Exclamation,
                                                           {typBinLocation.Code, typProduct.Code, sMsg})
                    Return False
                End If
            End If

            'Validate poisons
            Dim iPoisonCount As Integer
            Dim iAllergenCount As Integer
            Dim lPoisons As New List(Of Long)
            Dim lAlergens As New List(Of Long)

            'First check if product has any poison and if poisons are restricted by bin
            If typProduct.PoisonSchedules.Count > 0 And _
                _typWMSDefaults.GetValue_DefaultValue("RESTRICT_POISONS_BY_BIN") > 0 Then

                'Validate poisons
                For Each typPoison In typProduct.PoisonSchedules
                    lPoisons.Add(typPoison.PoisonScheduleID)
                Next

                ' iPoisonCount is how many of the bin's poison schedules also appear on the
                ' product.
                iPoisonCount = typBinLocation.PoisonSchedules.Where(Function(x) lPoisons.Contains(x.PoisonScheduleID)).Count

                ' RESTRICT_POISONS_BY_BIN holds a RESTRICTION_RULE ID, and any value above 0
                ' switches the check on. Rule 2 needs at least half the product's schedules in the
                ' bin, rounded up: a product with 3 schedules needs Ceiling(3/2) = 2, so a bin
                ' holding 1 of them fails. Rule 1 needs all of them and rule 3 at least one; any
                ' other value passes.
                If _typWMSDefaults.GetValue_DefaultValue("RESTRICT_POISONS_BY_BIN") = clsParamVar.GetID(typConnection, "RESTRICTION_RULE", 2) Then
                    If iPoisonCount < Math.Ceiling(typProduct.PoisonSchedules.Count / 2) Then
                        bValidatePoisonRestriction = False
                    End If

                ElseIf _typWMSDefaults.GetValue_DefaultValue("RESTRICT_POISONS_BY_BIN") = clsParamVar.GetID(typConnection, "RESTRICTION_RULE", 1) Then
                    If iPoisonCount <> typProduct.PoisonSchedules.Count Then
                        bValidatePoisonRestriction = False
                    End If

                ElseIf _typWMSDefaults.GetValue_DefaultValue("RESTRICT_POISONS_BY_BIN") = clsParamVar.GetID(typConnection, "RESTRICTION_RULE", 3) Then
                    If iPoisonCount = 0 Then
                        bValidatePoisonRestriction = False
                    End If
                End If

                If bValidatePoisonRestriction = False Then
                    If bWarnOnly Then
                        If typConnection.chlHandler.MLMsg_Handler("ValidateBinLocation_3",
                                                                  MsgBoxStyle.Question + MsgBoxStyle.YesNo, {
                                                                      typBinLocation.Code, typProduct.Code}) <>
                           MsgBoxResult.No Then

                        Else
                            Return False
                        End If
                    Else
                        typConnection.chlHandler.MLMsg_Handler("ValidateBinLocation_4", MsgBoxStyle.Exclamation,
                                                               {typBinLocation.Code, typProduct.Code})
                        Return False
                    End If
                End If
            End If

            'Validate allergens
            'First check if product has any allergens and if allergens are restricted by bin
            If typProduct.Allergens.Count > 0 And _
               _typWMSDefaults.GetValue_DefaultValue("RESTRICT_ALLERGENS_BY_BIN") > 0 Then

                For Each typAllergen In typProduct.Allergens
                    lAlergens.Add(typAllergen.AllergenID)
                Next

                ' Counted and judged exactly as for poisons, against RESTRICT_ALLERGENS_BY_BIN.
                ' With rule 1, a product with 2 allergens needs both in the bin; with rule 3, one
                ' match is enough.
                iAllergenCount = typBinLocation.Allergens.Where(Function(x) lAlergens.Contains(x.AllergenID)).Count

                If _typWMSDefaults.GetValue_DefaultValue("RESTRICT_ALLERGENS_BY_BIN") = clsParamVar.GetID(typConnection, "RESTRICTION_RULE", 2) Then
                    If iAllergenCount < Math.Ceiling(typProduct.Allergens.Count / 2) Then
                        bValidateAllergenRestriction = False
                    End If

                ElseIf _typWMSDefaults.GetValue_DefaultValue("RESTRICT_ALLERGENS_BY_BIN") = clsParamVar.GetID(typConnection, "RESTRICTION_RULE", 1) Then
                    If iAllergenCount <> typProduct.Allergens.Count Then
                        bValidateAllergenRestriction = False
                    End If

                ElseIf _typWMSDefaults.GetValue_DefaultValue("RESTRICT_ALLERGENS_BY_BIN") = clsParamVar.GetID(typConnection, "RESTRICTION_RULE", 3) Then
                    If iAllergenCount = 0 Then
                        bValidateAllergenRestriction = False
                    End If
                End If

                If bValidateAllergenRestriction = False Then
                    If bWarnOnly Then
                        If typConnection.chlHandler.MLMsg_Handler("ValidateBinLocation_5",
                                                                  MsgBoxStyle.Question + MsgBoxStyle.YesNo, {
                                                                      typBinLocation.Code, typProduct.Code}) <>
                           MsgBoxResult.No Then

                        Else
                            Return False
                        End If
                    Else
                        typConnection.chlHandler.MLMsg_Handler("ValidateBinLocation_6", MsgBoxStyle.Exclamation,
                                                               {typBinLocation.Code, typProduct.Code})
                        Return False
                    End If
                End If

            End If

            ' Reached when every enabled check passed, or each warning was answered with something
            ' other than No.
            Return True

        Catch ex As Exception
            ' Any exception is reported and refuses the product by returning False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
