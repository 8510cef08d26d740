Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary
Imports CommonLibrary.clsGeneral
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Enums
Imports CommonLibrary.clsColourFunctions
Imports LANTAVIA.Forms
Imports LANTAVIA.Entities
Imports DBStructure.Validations
Imports DBComCode = LANTAVIA.Components.clsDBComCodeLookup
Imports DBRevenue = DBStructure.clsDiscountRates
Imports CommonRevenue = LANTAVIA.Components.CommonRevenue
Imports DBCzone = DBStructure.clsChargeZone
Imports DBConn = CommonLibrary.clsConstants
Imports ParamGeneral = DBStructure.clsParamVar
Imports DBDrivers = DBStructure.clsConsignmentDrivers
Imports DBTMSCN = DBStructure.clsTMSConsignment
Imports DBPark = DBStructure.clsParkingDepots
Imports DBExch = ExchangeRateComponent.clsExchangeRates
Imports DBSerType = DBStructure.clsServiceTypes
Imports DBTrack = TrackingAndTracing.clsTracking
Imports DBLogEvents = LANTAVIA.Components.clsClientEventLog
Imports DBComs = DBStructure.clsCommunications
Imports DBSystComs = LANTAVIA.Components.SystEvents.clsCommunications
Imports DBSysEvents = LANTAVIA.Components.SystEvents.clsSystemEvents
Imports DBAudit = DBStructure.clsAuditLog
Imports DBPayments = DBStructure.clsCNPayments
Imports ICSFORMS = DBStructure.clsLANTAVIAForms
Imports LANTAVIAPrinting = CommonLibrary.clsPrinting
Imports LANTAVIAVersion = CommonLibrary.clsVersioning
Imports DBDepot = DBStructure.clsDepot
Imports DOCS = DBStructure.clsDocuments
Imports Select_Forms = CommonLibrary.clsSelectForms
Imports RevenueFunctions = CommonLibrary.clsRevenueFunctions
Imports DBDiscount = DBStructure.clsClientDiscounts
Imports DBClearance = LANTAVIA.Components.clsCustomsLookup
Imports CNValidation = DBStructure.Validations.clsValidations
Imports DBMCN = DBStructure.clsManifestedConsignments
Imports DBConsignments = DBStructure.clsConsignment
Imports DBMainDepot = DBStructure.clsMainDepots
Imports DBMailServers = DBStructure.clsMailServers
Imports DBUpdater = LANTAVIA.Components.LANTAVIAUpdater
Imports DBRevision = DBStructure.clsRevenueCodeLookup
Imports DBTypeCharge = DBStructure.clsChargeTypeRevenueCodeLookup
Imports DBUser = DBStructure.clsUser
Imports DBInsuranceRates = DBStructure.clsInsuranceRates
Imports DBConsignmentRates = DBStructure.clsRates
Imports DBCustomsAgents = DBStructure.clsCustomsAgents
Imports DBVersionControl = DBStructure.clsDatabaseVersionControl
Imports DBGroupage = DBStructure.clsGroupageCNs
Imports DBCurrency = DBStructure.clsCurrency
Imports DBLoading = DBStructure.clsLoading
Imports DBZipCodes = DBStructure.clsZipCodes
Imports DBCentralHandler = CentralHandlerLibrary.CentralHandler
Imports DBSenderReceiver = DBStructure.clsSenderReceiver
Imports DBUnavailableDates = DBStructure.clsUnavailableDates
Imports DBClearanceItem = DBStructure.clsCNClearanceItems
Imports DBCheques = DBStructure.clsCheques
Imports DBAcceptedCurrency = DBStructure.clsAcceptedCurrencyRate
Imports DBLabPrint = LANTAVIA.Components.clsLabelPrinting
Imports DBReport = LANTAVIA.Components.clsReportBuilder
Imports DBPODs = DBStructure.clsProofOfDelivery
Imports DBExceptions = DBStructure.clsExceptions
Imports DBLoadDet = DBStructure.clsLoadingDetail
Imports DBEDI = DBStructure.clsEDI
Imports DBRate = DBStructure.clsRates
Imports LANTAVIAClasses = LANTAVIA.Entities.Classes
Imports ProofsOfDelivery = DBStructure.clsProofOfDelivery
Imports System.Data.SqlClient
Imports CommonLibrary.clsGeneral.CloudStorage.EnterpriseIntegrations.ReportsStore
Imports ClientSpecificInterface
Imports CommonLibrary.clsSelectForms.SearchControlTypes
Imports System.Reflection
Imports CommonLibrary
Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

#Region "Label Printing Feedback"

#Region "Get Consignment Copies"
    ''' <summary>
    ''' Returns one CopyDetail per row of the CONSIGNMENT_COPIES parameter. The list is empty when
    ''' the CN_MULTIPLECOPIES default is not Yes.
    ''' </summary>
    Public Shared Function GetConsignmentCopies(typConnection As IConnectionVars) As List(Of ICSFORMS.CopyDetail)
        Dim lstConsignmentCopies As New List(Of ICSFORMS.CopyDetail)
        Try
            Dim dataSetCopies As DataSet
            Dim typCopy As ICSFORMS.CopyDetail

            'Only use multi copy printing when the consignment defaults say the system uses it.
            If _typConsignmentDefaults(typConnection).GetValue_DefaultValue("CN_MULTIPLECOPIES") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) Then

                dataSetCopies = typConnection.prmParameters.GetParamDataset("CONSIGNMENT_COPIES", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(dataSetCopies) = TrueFalseErrorType.Err_Occured Then
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    ' On this path callers get the empty list.
                    Return lstConsignmentCopies
                End If

                'Loop through
                For i = 0 To dataSetCopies.Tables(0).Rows.Count - 1
                    ' A new CopyDetail per row, so every entry in the list is its own instance.
                    typCopy = New ICSFORMS.CopyDetail
                    With dataSetCopies.Tables(0).Rows(i)
                        typCopy.CopyHeader = .Item("Description").ToString
                        lstConsignmentCopies.Add(typCopy)
                    End With
                Next
            End If

        Catch ex As Exception
            ' After an exception the rows added so far are still returned.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstConsignmentCopies
    End Function
#End Region

#Region "Increment"
#Region "Consignment"

    ''' <summary>
    ''' Writes the printed flag for one consignment. Only setting it to Yes passes the consignment
    ''' on for reassignment; clearing it leaves AssignedToID alone.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(lConsignmentID As Long, ynPrinted As YesNoType, typConnection As IConnectionVars)
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_UpdatePrintedFlag(lConsignmentID, ynPrinted, typConnection)
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

            If ynPrinted = YesNoType.Yes Then
                SetAssignedToCurrentUser(lConsignmentID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Each ID goes through the single overload, which handles its own exceptions. One failing ID
    ''' is reported and the rest are still processed.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(lConsignmentIDs As List(Of Long), ynPrinted As YesNoType, typConnection As IConnectionVars)
        Try
            For Each lngConsignmentID In lConsignmentIDs
                UpdatePrintedFlag(lngConsignmentID, ynPrinted, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Counts one label print and then hands the consignment to the current user if a system user
    ''' holds it.
    ''' </summary>
    Public Shared Sub IncrementLabelPrintCounter(lConsignmentID As Long, typConnection As IConnectionVars)
        Try
            Dim strSQL As String = ""

            ' The increment is done in the database, not read and written back here, so prints
            ' from different sessions each add one.
            strSQL = "UPDATE TMS_Consignment SET " &
                        "LabelPrintCount = LabelPrintCount + 1 " &
                     "WHERE ID = " & lConsignmentID
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

            ' This runs after every print, whatever the ExecSQL result was.
            SetAssignedToCurrentUser(lConsignmentID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the keys are used. The string values play no part.
    ''' </summary>
    Public Shared Sub IncrementLabelPrintCounter(lConsignmentIDs As Dictionary(Of Long, String), typConnection As IConnectionVars)
        Try
            For Each lngConsignmentID As Long In lConsignmentIDs.Keys
                IncrementLabelPrintCounter(lngConsignmentID, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Public Shared Sub IncrementLabelPrintCounter(lConsignmentIDs As List(Of Long), typConnection As IConnectionVars)
        Try
            For Each lngConsignmentID As Long In lConsignmentIDs
                IncrementLabelPrintCounter(lngConsignmentID, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
#End Region

#End Region

#Region "Reset"

    ''' <summary>
    ''' Sets the pickup reported flag back to 0 for a single consignment. Nothing else on the row
    ''' changes.
    ''' </summary>
    Public Shared Sub ResetPickupReportedFlag(lConsignmentID As Long, typConnection As IConnectionVars)
        Try
            Dim strSQL As String = ""

            strSQL = "UPDATE TMS_Consignment SET " &
                            "PickupReportedFlag = 0 " &
                     "WHERE ID = " & lConsignmentID
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Public Shared Sub ResetDeliveryReportedFlag(lConsignmentID As Long, typConnection As IConnectionVars)
        Try
            Dim strSQL As String = ""

            strSQL = "UPDATE TMS_Consignment SET " &
                            "DeliveryReportedFlag = 0 " &
                     "WHERE ID = " & lConsignmentID
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a consignment to the current user only when its present assignee is one of the EDI,
    ''' web or exe system users named in ClientPreferences. Consignments held by a person, or with
    ''' AssignedToID 0, are not touched.
    ''' </summary>
    Public Shared Sub SetAssignedToCurrentUser(lConsignmentID As Long, typConnection As IConnectionVars)
        Try
            Dim strSQL As String = ""

            strSQL = "UPDATE TMS_Consignment SET AssignedToID = " & typConnection.chlHandler.UserID
            strSQL &= " FROM TMS_Consignment "
            strSQL &= " WHERE ID = " & lConsignmentID
            ' Requiring AssignedToID > 0 keeps unassigned consignments from being claimed.
            strSQL &= " AND AssignedToID > 0 AND AssignedToID IN("
            strSQL &= "   SELECT DefaultID FROM ClientPreferences WHERE FieldName IN("
            strSQL &= "'CONSIGNMENT_ENTRY_EDI_SYSTEM_USER' "
            strSQL &= ", 'CONSIGNMENT_ENTRY_WEB_SYSTEM_USER' "
            strSQL &= ", 'CONSIGNMENT_ENTRY_EXE_SYSTEM_USER' "
            ' Requiring DefaultID > 0 stops an unset preference from matching anything.
            strSQL &= " ) AND DefaultID > 0) "

            ' The ExecSQL result is not checked. Zero rows affected is the normal outcome when a
            ' person already holds the consignment.
            typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

#End Region

#End Region
    ''' <summary>
    ''' Returns NumField1 of CN_DELIVERDAYS only when its FlagField1 is Yes, otherwise 0. After an
    ''' exception it also returns 0.
    ''' </summary>
    Public Shared Function GetDeliveryDays(typConnection As IConnectionVars) As Integer
        Try
            Dim typParam As cls_Param

            typParam = ParamGeneral.GetClass(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "CN_DELIVERDAYS", False)
            If typParam.FlagField1 = YesNoType.Yes Then
                GetDeliveryDays = typParam.NumField1
            Else
                GetDeliveryDays = 0
            End If
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Returns CN_NUM_WORKING_DAYS, or 5 when that setting is 0.
    ''' </summary>
    Public Shared Function GetWorkingDays(typConnection As IConnectionVars) As Integer
        Try
            GetWorkingDays = ParamGeneral.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "CN_NUM_WORKING_DAYS", ReturnTypes.NumField1, False, False)
            ' If GetValue throws, this line never runs and the function returns 0, not 5.
            If GetWorkingDays = 0 Then GetWorkingDays = 5
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Works out the delivery date for a consignment, counting from dtePickupDate or, when none is
    ''' given, from the consignment's PickupDate.
    ''' </summary>
    Public Shared Function GetDeliveryDate(typConsignment As cls_TMS_Consignment,
                                           typConnection As IConnectionVars,
                                           Optional dtePickupDate As Date = Nothing) As Date
        Dim dteDeliveryDate As Date
        Try
            ' An omitted Date equals Nothing (Date.MinValue). Passing that value explicitly also
            ' falls back to PickupDate.
            If dtePickupDate = Nothing Then dtePickupDate = typConsignment.PickupDate
            _typChargeZone = SetChargeZone(typConsignment, typConnection)
            ' The True argument makes the overload read the charge zone directly. The shared field
            ' set by SetChargeZone just above is not replaced.
            dteDeliveryDate = GetDeliveryDate(typConsignment.ChargeZoneID, dtePickupDate, typConnection,
                                              e_UnavailableDateType.Delivery, typConsignment.PickupDepotID,
                                              typConsignment.DeliveryDepotID,
                                              typConsignment.DebtorID, typConsignment.ReceiverID, True, typConsignment.AutoDelivery = 1, typConsignment.AutoPickup = 1, typConsignment.DirectDeliveryFlag = YesNoType.Yes)
            ' Without a charge zone, an existing delivery date is kept unless it is earlier than
            ' the calculated one. Example: a stored Friday against a calculated Wednesday stays
            ' Friday. With a charge zone, the calculated date always wins.
            If typConsignment.DeliveryDate <> Nothing AndAlso _typChargeZone.ID = 0 Then
                'Only move forward
                If typConsignment.DeliveryDate < dteDeliveryDate Then
                    Return dteDeliveryDate
                Else
                    Return typConsignment.DeliveryDate
                End If
            End If

            Return dteDeliveryDate
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Reached only after an exception. Now includes the current time of day.
        Return Now
    End Function

    ''' <summary>
    ''' Transit days come from the charge zone. With no zone the value is 0 for auto delivery, auto
    ''' pickup or direct delivery, and 1 otherwise.
    ''' </summary>
    Public Shared Function GetDeliveryDate(iChargeZoneID As Long, dteStartingDate As Date, typConnection As IConnectionVars, eTypeID As e_UnavailableDateType,
                                           iSenderDepotID As Long, iReceiverDepotID As Long, iDebtorID As Long,
                                           iSenderReceiverID As Long, Optional bDoNotCacheChargeZone As Boolean = False, Optional bAutoDelivery As Boolean = False, Optional bAutoPickup As Boolean = False, Optional bDirectDelivery As Boolean = False) As Date
        ' This is the value returned if anything below throws.
        GetDeliveryDate = Date.Now
        Try
            Dim iDeliveryDays As Integer

            If iChargeZoneID = 0 Then
                ' With 0 days the date is returned as given, even if it falls on a weekend or an
                ' unavailable date.
                If (bAutoDelivery Or bAutoPickup Or bDirectDelivery) Then
                    iDeliveryDays = 0
                Else
                    iDeliveryDays = 1
                End If

            Else

                ' Callers that pass True always get a fresh lookup, and the shared cache stays as
                ' it was.
                If bDoNotCacheChargeZone Then
                    iDeliveryDays = clsChargeZone.GetChargeZone(iChargeZoneID, typConnection).TransitDays
                Else
                    ' The cache is reloaded when it is empty, has ID 0, or belongs to another
                    ' zone.
                    If _typChargeZone Is Nothing OrElse
                        (_typChargeZone.ID = 0 OrElse _typChargeZone.ID <> iChargeZoneID) Then
                        _typChargeZone = clsChargeZone.GetChargeZone(iChargeZoneID, typConnection)
                    End If
                    iDeliveryDays = _typChargeZone.TransitDays
                End If

            End If

            GetDeliveryDate = CalculateDeliveryDate(dteStartingDate, iDeliveryDays, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Steps forward one day at a time and counts only days that are neither excluded weekends nor
    ''' unavailable dates. The starting date itself never counts.
    ''' </summary>
    Private Shared Function CalculateDeliveryDate(dteStartingDate As Date, iDeliveryDays As Integer, eTypeID As e_UnavailableDateType,
                                                  iSenderDepotID As Integer, iReceiverDepotID As Integer, iDebtorID As Integer, iSenderReceiverID As Integer,
                                                  typConnection As IConnectionVars) As Date
        ' AddDays keeps the time of day of the starting date.
        Dim dteCalculatedDeliveryDate As Date = dteStartingDate
        Try
            'Get the rules for the starting date

            Dim iDeliveryDaysCount As Integer = iDeliveryDays
            Dim bExcludeWeekends As Boolean = clsClientPreferences.GetClientPrefYesNo("CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY", typConnection, YesNoType.No)
            Dim bWeekendDate As Boolean = False
            Dim bHolidayDate As Boolean = False

            'Start at day 1 and work out which is the next working day
            While iDeliveryDaysCount <> 0
                bWeekendDate = False
                bHolidayDate = False

                'Increment a day
                dteCalculatedDeliveryDate = dteCalculatedDeliveryDate.AddDays(1)

                If bExcludeWeekends Then
                    If dteCalculatedDeliveryDate.DayOfWeek = DayOfWeek.Saturday OrElse
                       dteCalculatedDeliveryDate.DayOfWeek = DayOfWeek.Sunday Then
                        bWeekendDate = True
                    End If
                End If

                ' This is one unavailable-date query per day stepped, including weekend days that
                ' are skipped.
                If clsUnavailableDates.Get_UnavailableDateCount(dteCalculatedDeliveryDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection) <> 0 Then
                    bHolidayDate = True
                End If

                'Reduce the day count if not dealing with a weekend or bank holiday.
                If Not bWeekendDate AndAlso Not bHolidayDate Then
                    ' Example: start Friday, 2 days, weekends excluded, no unavailable dates.
                    ' Saturday and Sunday are skipped, Monday counts 1 and Tuesday counts 2, so
                    ' the result is Tuesday.
                    iDeliveryDaysCount = iDeliveryDaysCount - 1
                End If
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dteCalculatedDeliveryDate
    End Function
    ''' <summary>
    ''' Same stepping as CalculateDeliveryDate, except that weekends are always skipped whatever the
    ''' client preference says.
    ''' </summary>
    Public Shared Function CalculatePickupTomorrowDate(dteStartingDate As Date, iDeliveryDays As Long, eTypeID As e_UnavailableDateType,
                                                  iSenderDepotID As Long, iReceiverDepotID As Long, iDebtorID As Long, iSenderReceiverID As Long,
                                                  typConnection As IConnectionVars) As Date
        Dim dteCalculatedDeliveryDate As Date = dteStartingDate
        Try
            'Get the rules for the starting date

            Dim iDeliveryDaysCount As Integer = iDeliveryDays
            ' Fixed to True here, unlike the other calculations, which read
            ' CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY.
            Dim bExcludeWeekends As Boolean = True
            Dim bWeekendDate As Boolean = False
            Dim bHolidayDate As Boolean = False

            'Start at day 1 and work out which is the next working day
            While iDeliveryDaysCount <> 0
                bWeekendDate = False
                bHolidayDate = False

                'Increment a day
                dteCalculatedDeliveryDate = dteCalculatedDeliveryDate.AddDays(1)

                If bExcludeWeekends Then
                    If dteCalculatedDeliveryDate.DayOfWeek = DayOfWeek.Saturday OrElse
                       dteCalculatedDeliveryDate.DayOfWeek = DayOfWeek.Sunday Then
                        bWeekendDate = True
                    End If
                End If

                If clsUnavailableDates.Get_UnavailableDateCount(dteCalculatedDeliveryDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection) <> 0 Then
                    bHolidayDate = True
                End If

                'Reduce the day count if not dealing with a weekend or bank holiday.
                If Not bWeekendDate AndAlso Not bHolidayDate Then
                    iDeliveryDaysCount = iDeliveryDaysCount - 1
                End If
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dteCalculatedDeliveryDate
    End Function
    ''' <summary>
    ''' Moves a pickup date off an unavailable date. When the start date returns 0 from
    ''' Get_UnavailableDateCount, the start date comes back unchanged, even if it is a weekend.
    ''' </summary>
    Public Shared Function CalculatePickupDate(dteStartingDate As Date, eTypeID As e_UnavailableDateType,
                                               iSenderDepotID As Integer, iReceiverDepotID As Integer, iDebtorID As Integer, iSenderReceiverID As Integer,
                                               typConnection As IConnectionVars) As Date
        Dim dteCalculatedDeliveryDate As Date = dteStartingDate
        Try
            'Get the rules for the starting date
            Dim iDeliveryDaysCount As Integer = 0
            Dim bExcludeWeekends As Boolean = clsClientPreferences.GetClientPrefYesNo("CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY", typConnection, YesNoType.No)
            Dim bWeekendDate As Boolean = False
            Dim bHolidayDate As Boolean = False


            ' The number of valid days to step is the value returned for the start date, not a
            ' fixed 1. A start date matching two entries moves forward two valid days.
            iDeliveryDaysCount = clsUnavailableDates.Get_UnavailableDateCount(dteCalculatedDeliveryDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection)
            'Start at day 1 and work out which is the next working day
            While iDeliveryDaysCount <> 0
                bWeekendDate = False
                bHolidayDate = False

                'Increment a day
                dteCalculatedDeliveryDate = dteCalculatedDeliveryDate.AddDays(1)

                If bExcludeWeekends Then
                    If dteCalculatedDeliveryDate.DayOfWeek = DayOfWeek.Saturday OrElse
                       dteCalculatedDeliveryDate.DayOfWeek = DayOfWeek.Sunday Then
                        bWeekendDate = True
                    End If
                End If

                If clsUnavailableDates.Get_UnavailableDateCount(dteCalculatedDeliveryDate, eTypeID, iSenderDepotID, iReceiverDepotID, iDebtorID, iSenderReceiverID, typConnection) <> 0 Then
                    bHolidayDate = True
                End If

                'Reduce the day count if not dealing with a weekend or bank holiday.
                If Not bWeekendDate AndAlso Not bHolidayDate Then
                    iDeliveryDaysCount = iDeliveryDaysCount - 1
                End If
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dteCalculatedDeliveryDate
    End Function
    ''' <summary>
    ''' Returns False when the date is unavailable or, if weekends are excluded, when it falls on a
    ''' Saturday or Sunday.
    ''' </summary>
    Public Shared Function IsDateValid(dteDateToValidate As Date, typConsignment As cls_TMS_Consignment, bIsPickup As Boolean,
                                       typConnection As IConnectionVars) As Boolean
        Try
            Dim bExcludeWeekends As Boolean = clsClientPreferences.GetClientPrefYesNo("CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY", typConnection, YesNoType.No)
            Dim lReceiverSenderID As Long
            ' Pickup and delivery are both checked against the Delivery unavailable-date type.
            ' Only the party ID changes: the sender for pickup, the receiver for delivery.
            If bIsPickup Then
                lReceiverSenderID = typConsignment.SenderID
            Else
                lReceiverSenderID = typConsignment.ReceiverID
            End If
            'Check that the date isn't a holiday.

            If clsUnavailableDates.Get_UnavailableDateCount(dteDateToValidate, e_UnavailableDateType.Delivery, typConsignment.PickupDepotID, typConsignment.DeliveryDepotID, typConsignment.DebtorID, lReceiverSenderID, typConnection) > 0 Then
                Return False
            End If

            If bExcludeWeekends Then
                Select Case dteDateToValidate.DayOfWeek
                    Case DayOfWeek.Sunday, DayOfWeek.Saturday
                        Return False
                End Select
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            ' An error counts as an invalid date.
            Return False
        End Try
    End Function
#Region "Import Exceptions"
    ''' <summary>
    ''' Shows the debtor's notes in a modal box when they are not empty and the
    ''' Consignment_Debtor_Notes preference is Yes. Returns True only when the box was shown.
    ''' </summary>
    Public Shared Function ShowDebtorNotes(typDebtor As cls_Debtor, typConnection As IConnectionVars) As Boolean
        ShowDebtorNotes = False
        Try

            ' Any non-zero length counts as True. Notes being Nothing throws here, is reported,
            ' and the result stays False.
            If CBool(typDebtor.Notes.Length) AndAlso clsSystemPreferences.GetSystemPreferences_ReturnYesNo(clsSystemPreferencesCode.Consignment_Debtor_Notes, ReturnTypes.NumField1, typConnection) = YesNoType.Yes Then
                MessageBox.Show(typDebtor.Notes, "Debtor Notes", MessageBoxButtons.OK)
                ShowDebtorNotes = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Sets each ByRef flag to True when a matching import exception row exists. Flags are never
    ''' set back to False, so callers must start them at False.
    ''' </summary>
    Public Shared Sub IsImportReferenceExceptionType(typConsignment As cls_TMS_Consignment, ByRef bDuplicateImportConsignmentRefernce As Boolean _
                                                              , ByRef bDuplicateImportCustomerReference As Boolean, ByRef bBlankConsignmentReference As Boolean, typConnection As IConnectionVars)
        Try
            Dim strSQL As String = ""
            Dim dsConsignmentExceptions As DataSet

            Dim lngDupConRefExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "DUPLICATE_REFERNCE_EXCEPTION", ReturnTypes.ID, False, False))
            Dim lngDupCustRefExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "DUPLICATE_CUSTOMER_REFERENCE_EXCEPTION", ReturnTypes.ID, False, False))
            Dim lngBlankConRefExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "BLANK_CONSIGNMENT_REFERENCE", ReturnTypes.ID, False, False))
            ' Cleared after the parameter reads and before the query, so the emptiness check below
            ' reflects only the query.
            typConnection.dbcConnector.ClearErrorException()

            strSQL = "Select ConsignmentID, ConsignmentImportExceptionTypeID From [TMS_CNImportExceptions] Where ConsignmentID = " & typConsignment.ID
            dsConsignmentExceptions = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result or an error leaves all three flags as they came in.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsConsignmentExceptions)
                Case TrueFalseErrorType.False
                    For Each drwException As DataRow In dsConsignmentExceptions.Tables(0).Rows
                        ' Val gives 0 for a value it cannot read as a number.
                        Dim lngImportExceptionTypeID As Long = Val(drwException.Item("ConsignmentImportExceptionTypeID"))

                        If lngImportExceptionTypeID = lngDupConRefExceptionTypeID Then
                            bDuplicateImportConsignmentRefernce = True
                        End If

                        ' Separate checks, not ElseIf, so one row sets every flag whose configured
                        ' type ID it matches.
                        If lngImportExceptionTypeID = lngDupCustRefExceptionTypeID Then bDuplicateImportCustomerReference = True
                        If lngImportExceptionTypeID = lngBlankConRefExceptionTypeID Then bBlankConsignmentReference = True
                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
#End Region
End Class
