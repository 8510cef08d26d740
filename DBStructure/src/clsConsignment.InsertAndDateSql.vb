' Builds, but does not run, SQL statement text for the TMS_Consignment table. One shared function
' turns a whole cls_TMS_Consignment object into an INSERT, and two short functions produce UPDATEs
' that change only the delivery date or the pickup date of one row, chosen by its ID. Each
' function takes an IConnectionVars: its dbcConnector supplies the Str2SQL and Date2SQL helpers
' that render text and date values, and its chlHandler receives any exception. No state is kept
' between calls, and the caller executes the returned string. On an exception each function
' returns an EXEC LogCriticalError statement naming itself instead of the intended statement.
Option Explicit On
Imports System.Text.RegularExpressions.Regex
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsCentralHandler
Imports System.Data.SqlClient
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LogSystem.clsLogSystem

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

#Region "GetSQL_XXX functions"

#Region "Insert"

    ''' <summary>
    ''' Concatenates a fixed column list and then a VALUES list in the same order, reading every
    ''' value from typTMS_Consignment. Values are rendered in four ways: strings go through Str2SQL,
    ''' dates through Date2SQL, Booleans through CInt, and numeric IDs and amounts are appended as
    ''' VB converts them to text. Two overrides let ready-made SQL expressions replace the object's
    ''' own values for the first two columns.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Consignment(
        ByVal typTMS_Consignment As cls_TMS_Consignment,
        ByVal typConnection As IConnectionVars,
        Optional ByVal sConsignmentNoSQL As String = "") As String
        '************************************************
        'PURPOSE: Return SQL string to insert a new record
        'RETURNS: (String) desirable SQL string

        Dim sSQL As String
        ' Gives the result a defined value before the Try begins building it.
        sSQL = ""
        ' Any exception anywhere in the build, including a Nothing object or member, is caught
        ' below and turns the whole result into the fallback statement.
        Try
            ' Inside this block every leading-dot member refers to typTMS_Consignment; a Nothing
            ' object raises on the first member read and ends in the Catch.
            With typTMS_Consignment
                ' The position of each column name here must match the position of its value in
                ' the VALUES list further down. Adding, removing or moving a column means editing
                ' both lists at once. A count mismatch fails when the statement runs, but two
                ' swapped columns of compatible types would insert silently into the wrong places.
                sSQL = " INSERT INTO [TMS_Consignment] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Consignment_Number] "
                sSQL = sSQL & ", [Consignment_Reference] "
                sSQL = sSQL & ", [Consignment_Date] "
                sSQL = sSQL & ", [DebtorID] "
                sSQL = sSQL & ", [CustomerReference] "
                sSQL = sSQL & ", [SenderID] "
                sSQL = sSQL & ", [SenderAddressID] "
                sSQL = sSQL & ", [SenderManAddress] "
                sSQL = sSQL & ", [SenderName] "
                sSQL = sSQL & ", [SenderContactName] "
                sSQL = sSQL & ", [SenderTelephoneNo] "
                sSQL = sSQL & ", [SenderAreaID] "
                sSQL = sSQL & ", [PickupFlag] "
                sSQL = sSQL & ", [PickupDate] "
                sSQL = sSQL & ", [PickupTimeFrom] "
                sSQL = sSQL & ", [PickupTimeTo] "
                sSQL = sSQL & ", [ReceiverID] "
                sSQL = sSQL & ", [ReceiverAddressID] "
                sSQL = sSQL & ", [ReceiverManAddress] "
                sSQL = sSQL & ", [ReceiverName] "
                sSQL = sSQL & ", [ReceiverContactName] "
                sSQL = sSQL & ", [ReceiverTelephoneNo] "
                sSQL = sSQL & ", [ReceiverAreaID] "
                sSQL = sSQL & ", [DeliveryFlag] "
                sSQL = sSQL & ", [DeliveryDate] "
                sSQL = sSQL & ", [DeliveryTimeFrom] "
                sSQL = sSQL & ", [DeliveryTimeTo] "
                sSQL = sSQL & ", [ActualDeliveryDate] "
                sSQL = sSQL & ", [ActualDeliveryTime] "
                sSQL = sSQL & ", [FinancialStatusID] "
                sSQL = sSQL & ", [PhysicalStatusID] "
                sSQL = sSQL & ", [Instructions] "
                sSQL = sSQL & ", [FreightTypeID] "
                sSQL = sSQL & ", [SalesmanID] "
                sSQL = sSQL & ", [PrintedFlag] "
                sSQL = sSQL & ", [PODRequiredFlag] "
                sSQL = sSQL & ", [TransportModeID] "
                sSQL = sSQL & ", [ChargeZoneID] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [DGSubClassID] "
                sSQL = sSQL & ", [DGUNIDNumber] "
                sSQL = sSQL & ", [DGShippingDesc] "
                sSQL = sSQL & ", [DGPAckGroupID] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [SubTotal] "
                sSQL = sSQL & ", [OrgSubTotal] "
                sSQL = sSQL & ", [OverrideSubTotal] "
                sSQL = sSQL & ", [ExtraCharges] "
                sSQL = sSQL & ", [Tax] "
                sSQL = sSQL & ", [Total] "
                sSQL = sSQL & ", [Note] "
                sSQL = sSQL & ", [Forwarding_PreforwarderID] "
                sSQL = sSQL & ", [Forwarding_OnforwarderID] "
                sSQL = sSQL & ", [Forwarding_PreforwardingReference] "
                sSQL = sSQL & ", [Forwarding_OnforwardingReference] "
                sSQL = sSQL & ", [PricingDetail] "
                sSQL = sSQL & ", [InsurerOfGoods] "
                sSQL = sSQL & ", [InsuredValue] "
                ' LastUpdated and DateEntered are listed here, but their values come from the
                ' server clock rather than from the object, as the VALUES list shows.
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [DateEntered] "
                sSQL = sSQL & ", [AutoPickup] "
                sSQL = sSQL & ", [AutoDelivery] "
                sSQL = sSQL & ", [CubicWeight] "
                sSQL = sSQL & ", [ChargeWeight] "
                sSQL = sSQL & ", [CubicOnForwardWeight] "
                sSQL = sSQL & ", [ChargeOnForwardWeight] "
                sSQL = sSQL & ", [CustomerManAddress] "
                sSQL = sSQL & ", [CustomerAddress] "
                sSQL = sSQL & ", [CustomerContactName] "
                sSQL = sSQL & ", [CustomerName] "
                sSQL = sSQL & ", [CNQuoteID] "
                sSQL = sSQL & ", [CustomerOrderID] "
                sSQL = sSQL & ", [ConsignImported] "
                sSQL = sSQL & ", [WebUserID] "
                sSQL = sSQL & ", [ContainerID] "
                sSQL = sSQL & ", [SealNo] "
                sSQL = sSQL & ", [PrintDate] "
                sSQL = sSQL & ", [PrintCount] "
                sSQL = sSQL & ", [ExtraChargeCalcDescription] "
                sSQL = sSQL & ", [ExtraChargesPricedOK] "
                sSQL = sSQL & ", [ConsignmentCalcDescription] "
                sSQL = sSQL & ", [PricedOK] "
                sSQL = sSQL & ", [BookInFlag] "
                sSQL = sSQL & ", [ZeroCostConsignment] "
                sSQL = sSQL & ", [IsConsolidatedChild] "
                sSQL = sSQL & ", [IsConsolidatedParent] "
                sSQL = sSQL & ", [ConsolidatedParentID] "
                sSQL = sSQL & ", [CategoryID] "
                sSQL = sSQL & ", [IsDamaged] "
                sSQL = sSQL & ", [IsShort] "
                sSQL = sSQL & ", [IsLate] "
                sSQL = sSQL & ", [ReturnRequestID] "
                sSQL = sSQL & ", [SubcontractorID] "
                sSQL = sSQL & ", [IsSpecialRequirements] "
                sSQL = sSQL & ", [PickupDepotID] "
                sSQL = sSQL & ", [DeliveryDepotID] "
                sSQL = sSQL & ", [Job_Reference] "
                sSQL = sSQL & ", [StockOrderID] "
                sSQL = sSQL & ", [ChargeTypeID] "
                sSQL = sSQL & ", [EDIResponseRequired] "
                sSQL = sSQL & ", [TransitDays] "
                sSQL = sSQL & ", [IsOversizeLoad] "
                sSQL = sSQL & ", [AssignedToID] "
                sSQL = sSQL & ", [IsHandUnload] "
                ' These four column names differ from the properties that feed them; the matching
                ' is done in the VALUES list beside IsTailLiftDelivery.
                sSQL = sSQL & ", [TailLiftOnDeliveryFlag] "
                sSQL = sSQL & ", [TailLiftOnPickupFlag] "
                sSQL = sSQL & ", [SideLoaderOnPickupFlag] "
                sSQL = sSQL & ", [SideLoaderOnDeliveryFlag] "
                sSQL = sSQL & ", [IsTailLift] "
                sSQL = sSQL & ", [IsPhoneCall] "
                sSQL = sSQL & ", [IsChepTransfer] "
                sSQL = sSQL & ", [IsTimeslot] "
                sSQL = sSQL & ", [IsPickupBooking] "
                sSQL = sSQL & ", [LoadInterfaced] "
                sSQL = sSQL & ", [LoadInterfacedDate] "
                sSQL = sSQL & ", [PalletPickUpForConsignmentID] "
                sSQL = sSQL & ", [RequiresPreDelivery] "
                sSQL = sSQL & ", [PreDeliveryCompleted] "
                sSQL = sSQL & ", [PreDeliveryBookinDate] "
                sSQL = sSQL & ", [PreDeliveryRejected] "
                sSQL = sSQL & ", [DirectDeliveryFlag] "
                sSQL = sSQL & ", [TotalCost] "
                sSQL = sSQL & ", [PickupArrivedDate] "
                sSQL = sSQL & ", [PickupArrivedUserID] "
                sSQL = sSQL & ", [ConsignmentPickupOptionID] "
                sSQL = sSQL & ", [ActualPickupDate] "
                sSQL = sSQL & ", [TotalWeight] "
                sSQL = sSQL & ", [TotalItems] "
                sSQL = sSQL & ", [TotalCostWeight] "
                sSQL = sSQL & ", [ContainerPickupSenderID] "
                ' The few vbNewLine breaks only add line breaks inside the text; SQL treats them
                ' as whitespace, so they do not change the statement.
                sSQL = sSQL & ", [ContainerPickupDirectFlag] " & vbNewLine
                sSQL = sSQL & ", [ContainerDropOffReceiverID] "
                sSQL = sSQL & ", [ContainerDropOffDirectFlag] " & vbNewLine
                sSQL = sSQL & ", [SenderResidentialFlag] "
                sSQL = sSQL & ", [ReceiverResidentialFlag] "
                sSQL = sSQL & ", [RevenueIncompleteFlag] "
                sSQL = sSQL & ", [RevenueManuallyAdjusted] "
                sSQL = sSQL & ", [ExternalNo] "
                sSQL = sSQL & ", [ExternalID] "
                sSQL = sSQL & ", [CarrierLabelFileName] "
                sSQL = sSQL & ", [SendInstructions] "
                sSQL = sSQL & ", [RecvInstructions] "
                sSQL = sSQL & ", [ConsolidatedPricingFlag] "
                sSQL = sSQL & ", [DimensionsExceededFlag] "
                sSQL = sSQL & ", [LastViewed] "
                sSQL = sSQL & ", [LastViewedByID] "
                sSQL = sSQL & ", [NotSplitFlag] "
                sSQL = sSQL & ", [PickupScheduledTime] "
                sSQL = sSQL & ", [DeliveryScheduledTime] "
                sSQL = sSQL & ", [TimedJobPickupTime] "
                sSQL = sSQL & ", [TimedJobDeliveryTime] "
                sSQL = sSQL & ", [UsingActualDimensionsFlag] "
                sSQL = sSQL & ", [AlwaysUseActualDimensionsFlag] "
                sSQL = sSQL & ", [AlwaysUseDeclaredDimensionsFlag] "
                sSQL = sSQL & ", [MultiLoadFlag] "
                sSQL = sSQL & ", [MultiLoadParentConsignmentID] "
                sSQL = sSQL & ", [CustomerPickupFlag] " & vbNewLine
                sSQL = sSQL & ", [CustomerDropOffFlag] " & vbNewLine
                sSQL = sSQL & ", [LabelImageFilename] " & vbNewLine
                sSQL = sSQL & ", [ExternalCommodityID] " & vbNewLine
                sSQL = sSQL & ", [BookingReference] " & vbNewLine
                sSQL = sSQL & ", [HasExceptionsFlag] " & vbNewLine
                ' Closes the column list; from here on each appended value lines up by position
                ' with one name above.
                sSQL = sSQL & " ) " & vbNewLine
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' When the caller passes sConsignmentNoSQL, it is inserted verbatim as the
                ' Consignment_Number value, so it must already be a complete SQL expression,
                ' because nothing quotes it. With the default empty string, the object's
                ' Consignment_Number is rendered through Str2SQL instead. Passing Nothing
                ' explicitly raises on Length and ends in the Catch.
                If sConsignmentNoSQL.Length > 0 Then
                    sSQL = sSQL & "  " & sConsignmentNoSQL
                Else
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Consignment_Number)
                End If
                ' Same override rule for Consignment_Reference, except that the override comes
                ' from the object's own _Consignment_ReferenceSQL member rather than a parameter;
                ' an empty member selects Str2SQL of Consignment_Reference.
                If ._Consignment_ReferenceSQL.Length > 0 Then
                    sSQL = sSQL & ", " & ._Consignment_ReferenceSQL
                Else
                    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                End If
                ' Consignment_Date is the first value rendered through Date2SQL; every later date
                ' and time column uses the same helper, so all dates in the statement share one
                ' format.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                ' Numeric members are concatenated with no helper, so their text is whatever VB's
                ' implicit conversion to String gives; for example, a DebtorID of 1234 contributes
                ' ", 1234".
                sSQL = sSQL & ", " & .DebtorID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL = sSQL & ", " & .SenderID
                sSQL = sSQL & ", " & .SenderAddressID
                ' SenderManAddress is appended bare like the IDs around it, not through Str2SQL
                ' like SenderName; the same holds for ReceiverManAddress and CustomerManAddress
                ' later.
                sSQL = sSQL & ", " & .SenderManAddress
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                sSQL = sSQL & ", " & .SenderAreaID
                sSQL = sSQL & ", " & .PickupFlag
                ' The pickup time window goes through Date2SQL like the pickup date itself, so
                ' both ends of the window are passed as full Date values; the delivery window
                ' below is handled the same way.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                sSQL = sSQL & ", " & .ReceiverID
                sSQL = sSQL & ", " & .ReceiverAddressID
                sSQL = sSQL & ", " & .ReceiverManAddress
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                sSQL = sSQL & ", " & .ReceiverAreaID
                sSQL = sSQL & ", " & .DeliveryFlag
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                sSQL = sSQL & ", " & .FinancialStatusID
                sSQL = sSQL & ", " & .PhysicalStatusID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQL = sSQL & ", " & .FreightTypeID
                sSQL = sSQL & ", " & .SalesmanID
                sSQL = sSQL & ", " & .PrintedFlag
                sSQL = sSQL & ", " & .PODRequiredFlag
                sSQL = sSQL & ", " & .TransportModeID
                sSQL = sSQL & ", " & .ChargeZoneID
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .DGSubClassID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & .DGPackGroupID
                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", " & .SubTotal
                sSQL = sSQL & ", " & .OrgSubTotal
                ' CInt on a Boolean gives -1 for True and 0 for False under VB rules.
                ' OverrideSubTotal and every later flag wrapped in CInt therefore reach the
                ' statement as -1 or 0 rather than as the words True or False.
                sSQL = sSQL & ", " & CInt(.OverrideSubTotal)
                sSQL = sSQL & ", " & .ExtraCharges
                sSQL = sSQL & ", " & .Tax
                sSQL = sSQL & ", " & .Total
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Note)
                sSQL = sSQL & ", " & .Forwarding_PreforwarderID
                sSQL = sSQL & ", " & .Forwarding_OnforwarderID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PricingDetail)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                sSQL = sSQL & ", " & .InsuredValue
                ' LastUpdated and DateEntered take GetDate() from the database server when the
                ' statement runs, so the object's own values for those two properties are never
                ' used; the trailing comments name the properties this replaces.
                sSQL = sSQL & ", GetDate() " '.LastUpdated
                ' LastUserID, unlike the two timestamps, still comes from the object, so the
                ' caller must set it before building the statement.
                sSQL = sSQL & ", " & .LastUserID
                sSQL = sSQL & ", getdate() " '.DateEntered
                sSQL = sSQL & ", " & .AutoPickup
                sSQL = sSQL & ", " & .AutoDelivery
                sSQL = sSQL & ", " & .CubicWeight
                sSQL = sSQL & ", " & .ChargeWeight
                sSQL = sSQL & ", " & .CubicOnForwardWeight
                sSQL = sSQL & ", " & .ChargeOnForwardWeight
                sSQL = sSQL & ", " & .CustomerManAddress
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL = sSQL & ", " & .CNQuoteID
                sSQL = sSQL & ", " & .CustomerOrderID
                sSQL = sSQL & ", " & .ConsignImported
                sSQL = sSQL & ", " & .WebUserID
                ' ContainerID and SealNo are read through their underscore-prefixed members rather
                ' than through public properties; SealNo is still rendered through Str2SQL.
                sSQL = sSQL & ", " & ._ContainerID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(._SealNo)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PrintDate)
                sSQL = sSQL & ", " & .PrintCount
                ' ToString is called on the two calculation descriptions before Str2SQL, so
                ' whatever object they hold becomes text first; if either is Nothing, the call
                ' raises and the Catch takes over.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExtraChargeCalcDescription.ToString)
                sSQL = sSQL & ", " & CInt(.ExtraChargesPricedOK)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentCalcDescription.ToString)
                sSQL = sSQL & ", " & CInt(.PricedOK)
                sSQL = sSQL & ", " & CInt(.BookInFlag)
                sSQL = sSQL & ", " & CInt(.ZeroCostConsignment)
                sSQL = sSQL & ", " & CInt(.IsConsolidatedChild)
                sSQL = sSQL & ", " & CInt(.IsConsolidatedParent)
                sSQL = sSQL & ", " & .ConsolidatedParentID
                sSQL = sSQL & ", " & .CategoryID
                sSQL = sSQL & ", " & CInt(.IsDamaged)
                sSQL = sSQL & ", " & CInt(.IsShort)
                sSQL = sSQL & ", " & CInt(.IsLate)
                sSQL = sSQL & ", " & .ReturnRequestID
                sSQL = sSQL & ", " & .SubcontractorID
                sSQL = sSQL & ", " & CInt(.IsSpecialRequirements)
                sSQL = sSQL & ", " & .PickupDepotID
                sSQL = sSQL & ", " & .DeliveryDepotID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Job_Reference)
                sSQL = sSQL & ", " & .StockOrderID
                sSQL = sSQL & ", " & .ChargeTypeID
                sSQL = sSQL & ", " & CInt(.EDIResponseRequired)
                sSQL = sSQL & ", " & .TransitDays
                sSQL = sSQL & ", " & CInt(.IsOversizeLoad)
                sSQL = sSQL & ", " & .AssignedToID
                sSQL = sSQL & ", " & CInt(.IsHandUnload)
                ' Pairing for the four renamed columns, in list order: TailLiftOnDeliveryFlag
                ' takes IsTailLiftDelivery, TailLiftOnPickupFlag takes IsTailLiftPickup,
                ' SideLoaderOnPickupFlag takes IsSideLoadPickup, and SideLoaderOnDeliveryFlag
                ' takes IsSideLoadDelivery.
                sSQL = sSQL & ", " & CInt(.IsTailLiftDelivery)
                sSQL = sSQL & ", " & CInt(.IsTailLiftPickup)
                sSQL = sSQL & ", " & CInt(.IsSideLoadPickup)
                sSQL = sSQL & ", " & CInt(.IsSideLoadDelivery)
                sSQL = sSQL & ", " & CInt(.IsTailLift)
                sSQL = sSQL & ", " & CInt(.IsPhoneCall)
                sSQL = sSQL & ", " & CInt(.IsChepTransfer)
                sSQL = sSQL & ", " & CInt(.IsTimeslot)
                sSQL = sSQL & ", " & CInt(.IsPickupBooking)
                sSQL = sSQL & ", " & CInt(.LoadInterfaced)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LoadInterfacedDate)
                sSQL = sSQL & ", " & .PalletPickUpForConsignmentID
                sSQL = sSQL & ", " & CInt(.RequiresPreDelivery)
                sSQL = sSQL & ", " & CInt(.PreDeliveryCompleted)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PreDeliveryBookinDate)
                sSQL = sSQL & ", " & CInt(.PreDeliveryRejected)
                sSQL = sSQL & ", " & CInt(.DirectDeliveryFlag)
                sSQL = sSQL & ", " & .TotalCost
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupArrivedDate)
                sSQL = sSQL & ", " & .PickupArrivedUserID
                sSQL = sSQL & ", " & .ConsignmentPickupOptionID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualPickupDate)
                sSQL = sSQL & ", " & .TotalWeight
                sSQL = sSQL & ", " & .TotalItems
                sSQL = sSQL & ", " & .TotalCostWeight
                sSQL = sSQL & ", " & .ContainerPickupSenderID
                sSQL = sSQL & ", " & CInt(.ContainerPickupDirectFlag)
                sSQL = sSQL & ", " & .ContainerDropOffReceiverID
                sSQL = sSQL & ", " & CInt(.ContainerDropOffDirectFlag)
                sSQL = sSQL & ", " & CInt(.SenderResidentialFlag)
                sSQL = sSQL & ", " & CInt(.ReceiverResidentialFlag)
                sSQL = sSQL & ", " & CInt(.RevenueIncompleteFlag)
                sSQL = sSQL & ", " & CInt(.RevenueManuallyAdjusted)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalNo)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalID)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CarrierLabelFileName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SendInstructions)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.RecvInstructions)
                sSQL = sSQL & ", " & CInt(.ConsolidatedPricingFlag)
                sSQL = sSQL & ", " & CInt(.DimensionsExceededFlag)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastViewed)
                sSQL = sSQL & ", " & .LastViewedByID
                sSQL = sSQL & ", " & CInt(.NotSplitFlag)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupScheduledTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryScheduledTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.TimedJobPickupTime)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.TimedJobDeliveryTime)
                sSQL = sSQL & ", " & CInt(.UsingActualDimensionsFlag)
                sSQL = sSQL & ", " & CInt(.AlwaysUseActualDimensionsFlag)
                sSQL = sSQL & ", " & CInt(.AlwaysUseDeclaredDimensionsFlag)
                sSQL = sSQL & ", " & CInt(.MultiLoadFlag)
                ' MultiLoadParentConsignmentID is appended as a bare number like the other ID
                ' links.
                sSQL = sSQL & ", " & .MultiLoadParentConsignmentID
                sSQL = sSQL & ", " & CInt(.CustomerPickupFlag)
                sSQL = sSQL & ", " & CInt(.CustomerDropOffFlag)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LabelImageFilename)
                sSQL = sSQL & ", " & .ExternalCommodityID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BookingReference)
                ' HasExceptionsFlag is the last value and matches the last column name,
                ' HasExceptionsFlag; keep any new column after it in both lists, or at the same
                ' position in each.
                sSQL = sSQL & ", " & CInt(.HasExceptionsFlag)
                ' Closes VALUES. The finished text is a single INSERT that returns no new identity
                ' value.
                sSQL = sSQL & " ) " & vbNewLine
            End With
        Catch ex As Exception
            ' On any exception the half-built text is discarded and replaced with a call to
            ' LogCriticalError that carries this function's name, for example EXEC
            ' LogCriticalError 'GetSQL_Insert_TMS_Consignment'. A caller that runs the result
            ' therefore executes that call rather than a truncated INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            ' The exception is also passed to the connection's central handler with
            ' MsgBoxStyle.Critical. sSQL has already been reassigned by then, so if the handler
            ' returns, the fallback text is what comes back.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The result is either the full INSERT or the fallback EXEC line. It is never empty,
        ' because the first statement in the Try already assigns the INSERT prefix.
        Return sSQL
    End Function

#End Region '/Insert

#Region "Update"

    ''' <summary>
    ''' Produces a one-row UPDATE of DeliveryDate, keyed on the table's ID column; no other column
    ''' changes, so LastUpdated and LastUserID keep their old values. Example: an lConsignmentID of
    ''' 1057 gives " UPDATE TMS_Consignment SET DeliveryDate = ", then Date2SQL's rendering of
    ''' dtNewDate, then " WHERE ID = 1057".
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryDate(ByVal lConsignmentID As Long,
                                                      ByVal dtNewDate As Date,
                                                      ByVal typConnection As IConnectionVars) As String
        '************************************************
        'PURPOSE: Return SQL string to update the consignment's Delivery Date
        'RETURNS: (String) desirable SQL string

        Dim sSQL As String
        ' Gives the result a defined value before the Try assigns the statement.
        sSQL = ""
        Try
            ' The new date goes through the connector's Date2SQL, the same helper the insert uses,
            ' so dates written by both statements are rendered in the same format.
            sSQL = " UPDATE TMS_Consignment SET DeliveryDate = " & typConnection.dbcConnector.Date2SQL(dtNewDate)
            ' The Long ID is appended as plain digits. An ID that matches no row gives an UPDATE
            ' that affects zero rows rather than an error.
            sSQL = sSQL & " WHERE ID = " & lConsignmentID
        Catch ex As Exception
            ' Same fallback as the insert, this time naming GetSQL_Update_DeliveryDate, so the
            ' caller runs the logging procedure instead of a partial UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returns either the complete UPDATE or the fallback EXEC line.
        Return sSQL
    End Function

    ''' <summary>
    ''' Mirrors GetSQL_Update_DeliveryDate but targets PickupDate. The two differ only in the column
    ''' name, so a change to the date rendering or error handling of one normally belongs in both.
    ''' </summary>
    Public Shared Function GetSQL_Update_PickupDate(ByVal lConsignmentID As Long,
                                                    ByVal dtNewDate As Date,
                                                    ByVal typConnection As IConnectionVars) As String
        '************************************************
        'PURPOSE: Return SQL string to update the consignment's Pickup Date
        'RETURNS: (String) desirable SQL string

        Dim sSQL As String
        sSQL = ""
        Try
            ' Only PickupDate is set; the pickup time window and the delivery columns are left
            ' unchanged by this statement.
            sSQL = " UPDATE TMS_Consignment SET PickupDate = " & typConnection.dbcConnector.Date2SQL(dtNewDate)
            ' The row is chosen by ID alone, so a zero or unknown lConsignmentID simply updates
            ' nothing.
            sSQL = sSQL & " WHERE ID = " & lConsignmentID
        Catch ex As Exception
            ' The fallback names GetSQL_Update_PickupDate, which is what lets the logging
            ' procedure tell the two update builders apart.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returns either the complete UPDATE or the fallback EXEC line.
        Return sSQL
    End Function


#End Region '/Update

#End Region '/GetSQL_XXX functions

End Class
