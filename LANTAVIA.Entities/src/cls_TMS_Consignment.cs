/*
 * Models one freight consignment as a mutable data holder: identifiers, sender and receiver
 * details, pickup and delivery times, pricing totals, many YesNoType flags, and child collections
 * such as item lines, extra charges, pallets and containers, plus underscore-prefixed working
 * values set by callers. Logic sits in a few members. The constructor gives the three array
 * properties empty arrays, and Clone copies the object with fresh arrays and lists for some
 * collections. IsQuote keeps each item line's quote flag in step with the consignment's, and the
 * GetTotal methods sum figures across ConsignmentLines. Two static methods decide whether a
 * requested operational or financial status change is allowed.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Text;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Most members are public auto-properties whose initializers give zero IDs, empty strings and
    /// YesNoType.No flags. DateTime members and a few strings and enums have no initializer and
    /// start at their type defaults.
    /// </summary>
    public class cls_TMS_Consignment : ICloneable
    {
        /// <summary>
        /// A public field rather than a property, with no initializer, so it starts at the enum's
        /// zero value; MemberwiseClone in Clone copies it like any other member.
        /// </summary>
        public YesNoType ConsolidatedPricingFlag;
        /// <summary>
        /// A public field that starts as false; Clone copies it through MemberwiseClone.
        /// </summary>
        public bool _HaveAllowedDGCombinations;

        public long ID { get; set; } = 0;
        public string Consignment_Number { get; set; } = "";

        /// <summary>
        /// The attribute limits the value to 100 characters only when DataAnnotations validation is
        /// run over the object; plain assignment is not checked. In the message, {0} becomes the
        /// field's display name and {1} the limit of 100.
        /// </summary>
        [StringLength(100, ErrorMessage = "The {0} field has a maximum length of {1} characters.")]
        public string Consignment_Reference { get; set; } = "";

        /// <summary>
        /// Same 100-character validation rule and message as Consignment_Reference.
        /// </summary>
        [StringLength(100, ErrorMessage = "The {0} field has a maximum length of {1} characters.")]
        public string CustomerReference { get; set; } = "";

        /// <summary>
        /// No initializer, so an unset date holds DateTime.MinValue; the same holds for every
        /// DateTime property in this class.
        /// </summary>
        public DateTime Consignment_Date { get; set; }
        public long DebtorID { get; set; } = 0;
        public long SenderID { get; set; } = 0;
        public long SenderAddressID { get; set; } = 0;
        public long SenderAreaID { get; set; } = 0;
        /// <summary>
        /// Defaults to 1, as does ReceiverManAddress, whereas CustomerManAddress defaults to 0.
        /// </summary>
        public int SenderManAddress { get; set; } = 1;
        public string SenderName { get; set; } = "";
        public string SenderContactName { get; set; } = "";
        public string SenderTelephoneNo { get; set; } = "";
        /// <summary>
        /// Stored as an int flag rather than YesNoType; defaults to 0, like DeliveryFlag.
        /// </summary>
        public int PickupFlag { get; set; } = 0;
        public DateTime PickupDate { get; set; }
        public DateTime PickupTimeFrom { get; set; }
        public DateTime PickupTimeTo { get; set; }
        public DateTime ActualPickupDate { get; set; }
        public long ReceiverID { get; set; } = 0;
        public long ReceiverAddressID { get; set; } = 0;
        public long ReceiverAreaID { get; set; } = 0;
        public int ReceiverManAddress { get; set; } = 1;
        public string ReceiverName { get; set; } = "";
        public string ReceiverContactName { get; set; } = "";
        public string ReceiverTelephoneNo { get; set; } = "";
        public int DeliveryFlag { get; set; } = 0;
        public DateTime DeliveryDate { get; set; }
        public DateTime DeliveryTimeFrom { get; set; }
        public DateTime DeliveryTimeTo { get; set; }
        public DateTime ActualDeliveryDate { get; set; }
        public DateTime ActualDeliveryTime { get; set; }
        public long FinancialStatusID { get; set; } = 0;
        public long PhysicalStatusID { get; set; } = 0;
        public long FreightTypeID { get; set; } = 0;
        public long SalesmanID { get; set; } = 0;
        public int PODRequiredFlag { get; set; } = 0; // PODRequiredFlag is INT in consignment table
        public long TransportModeID { get; set; } = 0;
        public long HeaderFreightTypeID { get; set; } = 0;
        public long ChargeZoneID { get; set; } = 0;
        public long EnteredByID { get; set; } = 0;
        public long DGClassID { get; set; } = 0;
        public long DGSubClassID { get; set; } = 0;
        public long DGPackGroupID { get; set; } = 0;
        /// <summary>
        /// List of deleted item IDs, kept separately from the DeletedLines array; Clone gives the
        /// copy its own list holding the same values.
        /// </summary>
        public List<long> DeletedItemLines { get; set; } = new List<long>();
        public string DGUNIDNumber { get; set; } = "";
        public string DGShippingDesc { get; set; } = "";
        public string Instructions { get; set; } = "";
        public string Note { get; set; } = "";
        /// <summary>
        /// SubTotal, OrgSubTotal, ExtraCharges, Tax and Total are decimals, while InsuredValue, the
        /// weight figures and TotalCost further down are doubles.
        /// </summary>
        public decimal SubTotal { get; set; } = 0;

        /// <summary>
        /// No initializer, so it takes the YesNoType zero value instead of the explicit
        /// YesNoType.No used by most other flags.
        /// </summary>
        public YesNoType OverrideSubTotal { get; set; }
        public decimal OrgSubTotal { get; set; } = 0;
        public decimal ExtraCharges { get; set; } = 0;
        public decimal Tax { get; set; } = 0;
        public decimal Total { get; set; } = 0;
        public double InsuredValue { get; set; } = 0;
        public string InsurerOfGoods { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; } = 0;
        public string User { get; set; } = "";
        public DateTime DateEntered { get; set; }
        public int AutoPickup { get; set; } = 0;
        public int AutoDelivery { get; set; } = 0;

        /// <summary>
        /// These weight figures are doubles, while TotalWeight and TotalCostWeight below are
        /// decimals; GetTotalWeight computes its own decimal result from the lines rather than
        /// reading any of them.
        /// </summary>
        public double CubicWeight { get; set; } = 0;
        public double ChargeWeight { get; set; } = 0;
        public double CubicOnForwardWeight { get; set; } = 0;
        public double ChargeOnForwardWeight { get; set; } = 0;
        public string CustomerName { get; set; } = "";
        public string CustomerAddress { get; set; } = "";
        public string CustomerContactName { get; set; } = "";
        public string CustomerPhone { get; set; } = "";
        public string CustomerEmail { get; set; } = "";
        public long CustomerOrderID { get; set; } = 0;
        public int ConsignImported { get; set; } = 0;
        public YesNoType AcceptedByCustomer { get; set; } = YesNoType.No;

        public long ConsignmentID { get; set; } = 0;
        public long InvoiceID { get; set; } = 0;
        public long CNQuoteID { get; set; } = 0;
        public long WebUserID { get; set; } = 0;
        public int CustomerManAddress { get; set; } = 0;
        public long Forwarding_PreforwarderID { get; set; } = 0;
        public long Forwarding_OnforwarderID { get; set; } = 0;
        /// <summary>
        /// Unlike most string properties, the two forwarding references have no initializer and
        /// start as null, so code reading them must allow for null.
        /// </summary>
        public string Forwarding_PreforwardingReference { get; set; }
        public string Forwarding_OnforwardingReference { get; set; }
        public int PrintedFlag { get; set; } = 0;
        public DateTime PrintDate { get; set; }
        public int PrintCount { get; set; } = 0;
        public YesNoType ExtraChargesPricedOK { get; set; } = YesNoType.No;
        public YesNoType PricedOK { get; set; } = YesNoType.No;
        public YesNoType ZeroCostConsignment { get; set; } = YesNoType.No;
        public YesNoType BookInFlag { get; set; } = YesNoType.No;
        public YesNoType IsConsolidatedChild { get; set; } = YesNoType.No;
        public YesNoType IsConsolidatedParent { get; set; } = YesNoType.No;
        public long ConsolidatedParentID { get; set; } = 0;
        public long CategoryID { get; set; } = 0;
        public string SendInstructions { get; set; } = ""; // not in DB
        public string RecvInstructions { get; set; } = ""; // not in DB
        public YesNoType IsDamaged { get; set; } = YesNoType.No;
        public YesNoType IsShort { get; set; } = YesNoType.No;
        public YesNoType IsLate { get; set; } = YesNoType.No;
        public YesNoType IsSpecialRequirements { get; set; } = YesNoType.No;
        public long ReturnRequestID { get; set; } = 0;
        public long SubcontractorID { get; set; } = 0;
        public long PickupDepotID { get; set; } = 0;
        public long DeliveryDepotID { get; set; } = 0;
        public long StockOrderID { get; set; } = 0;
        public long ChargeTypeID { get; set; } = 0;
        public YesNoType EDIResponseRequired { get; set; } = YesNoType.No;

        public decimal TransitDays { get; set; } = 0;
        public int LabelPrintCount { get; set; } = 0;
        public YesNoType IsOversizeLoad { get; set; } = YesNoType.No;
        public long AssignedToID { get; set; } = 0;
        public YesNoType IsHandUnload { get; set; } = YesNoType.No;
        public YesNoType IsTailLift { get; set; } = YesNoType.No;
        public YesNoType IsTailLiftDelivery { get; set; } = YesNoType.No;
        public YesNoType IsTailLiftPickup { get; set; } = YesNoType.No;
        public YesNoType IsSideLoadPickup { get; set; } = YesNoType.No;
        public YesNoType IsSideLoadDelivery { get; set; } = YesNoType.No;
        public YesNoType IsPhoneCall { get; set; } = YesNoType.No;
        public YesNoType IsChepTransfer { get; set; } = YesNoType.No;
        public YesNoType IsTimeslot { get; set; } = YesNoType.No;
        public YesNoType IsPickupBooking { get; set; } = YesNoType.No;
        public YesNoType LoadInterfaced { get; set; } = YesNoType.No;
        public DateTime LoadInterfacedDate { get; set; }
        public int PickupAttempts { get; set; } = 0;
        public long PalletPickUpForConsignmentID { get; set; } = 0;
        public long PODID { get; set; } = 0;
        public YesNoType RequiresPreDelivery { get; set; } = YesNoType.No;
        public YesNoType PreDeliveryCompleted { get; set; } = YesNoType.No;
        public DateTime PreDeliveryBookinDate { get; set; }
        public YesNoType PreDeliveryRejected { get; set; } = YesNoType.No;
        public YesNoType DirectDeliveryFlag { get; set; } = YesNoType.No;
        public DateTime PickupArrivedDate { get; set; }
        public long PickupArrivedUserID { get; set; } = 0;
        public long ConsignmentPickupOptionID { get; set; } = 0;
        public decimal TotalWeight { get; set; } = 0;
        public int TotalItems { get; set; } = 0;
        public decimal TotalCostWeight { get; set; } = 0;
        public double TotalCost { get; set; } = 0;
        public DateTime DestinationArrivedDate { get; set; }
        public long DestinationArrivedUserID { get; set; } = 0;
        public DateTime DestinationDeliveredDate { get; set; }
        public long DestinationDeliveredUserID { get; set; } = 0;
        public int LocalPackage { get; set; } = 0;
        public long ContainerPickupSenderID { get; set; } = 0;
        public YesNoType ContainerPickupDirectFlag { get; set; } = YesNoType.No;
        public long ContainerDropOffReceiverID { get; set; } = 0;
        public YesNoType ContainerDropOffDirectFlag { get; set; } = YesNoType.No;
        public YesNoType SenderResidentialFlag { get; set; } = YesNoType.No;
        public YesNoType ReceiverResidentialFlag { get; set; } = YesNoType.No;
        public YesNoType RevenueIncompleteFlag { get; set; } = YesNoType.No;
        public YesNoType RevenueManuallyAdjusted { get; set; } = YesNoType.No;
        public YesNoType DimensionsExceededFlag { get; set; } = YesNoType.No;
        public long LastViewedByID { get; set; } = 0;
        public DateTime LastViewed { get; set; }
        public YesNoType NotSplitFlag { get; set; } = YesNoType.No;
        public DateTime PickupScheduledTime { get; set; }
        public DateTime DeliveryScheduledTime { get; set; }
        public DateTime TimedJobPickupTime { get; set; }
        public DateTime TimedJobDeliveryTime { get; set; }
        public YesNoType UsingActualDimensionsFlag { get; set; } = YesNoType.No;
        public YesNoType AlwaysUseActualDimensionsFlag { get; set; } = YesNoType.No;
        public YesNoType AlwaysUseDeclaredDimensionsFlag { get; set; } = YesNoType.No;
        public YesNoType MultiLoadFlag { get; set; } = YesNoType.No;
        public long MultiLoadParentConsignmentID { get; set; } = 0;
        public YesNoType CustomerPickupFlag { get; set; } = YesNoType.No;
        public YesNoType CustomerDropOffFlag { get; set; } = YesNoType.No;
        /// <summary>
        /// No initializer, so null until set; BookingReference below is the same.
        /// </summary>
        public string LabelImageFilename { get; set; }
        public long ExternalCommodityID { get; set; } = 0;
        public string BookingReference { get; set; }
        public YesNoType HasExceptionsFlag { get; set; } = YesNoType.No;

        /// <summary>
        /// Starts as an empty array from the constructor. The setter accepts null, which
        /// SetLineQuoteValues and the GetTotal methods treat as no lines, but Clone would throw
        /// NullReferenceException on it.
        /// </summary>
        public cls_TMS_ConsignmentLine[] ConsignmentLines { get; set; }
        /// <summary>
        /// Created per instance, but Clone does not replace it, so a clone and its source share the
        /// same address object; ReceiverAddress, Customer and the other uncopied references behave
        /// the same.
        /// </summary>
        public cls_Address SenderAddress { get; set; } = new cls_Address();
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
        /// <summary>
        /// Empty array from the constructor; Clone gives the copy a new array holding the same
        /// charge objects.
        /// </summary>
        public cls_TMS_ConsignmentExtraCharges[] ExtraChargeLines { get; set; }
        /// <summary>
        /// Empty array from the constructor; Clone copies it into a new array of longs, so the copy
        /// can be changed without affecting the source.
        /// </summary>
        public long[] DeletedLines { get; set; }
        public YesNoType EmailSent { get; set; } = YesNoType.No;
        /// <summary>
        /// Clone builds new PalletDetail and ContainerLines lists over the same elements;
        /// FleetLines, RevenueLines, ConsolidatedConsignments and ConsignmentExceptions are not
        /// replaced and stay shared between clone and source.
        /// </summary>
        public List<cls_TMS_ConsignmentPallet> PalletDetail { get; set; } = new List<cls_TMS_ConsignmentPallet>();
        public List<cls_TMS_ConsignmentContainer> ContainerLines { get; set; } = new List<cls_TMS_ConsignmentContainer>();
        public List<cls_TMS_ConsignmentFleet> FleetLines { get; set; } = new List<cls_TMS_ConsignmentFleet>();
        public List<cls_TMS_ConsignmentRevenue> RevenueLines { get; set; } = new List<cls_TMS_ConsignmentRevenue>();
        /// <summary>
        /// Holds other instances of this same class, so one consignment can carry a tree of
        /// consolidated consignments.
        /// </summary>
        public List<cls_TMS_Consignment> ConsolidatedConsignments { get; set; } = new List<cls_TMS_Consignment>();
        public List<cls_TMS_CNImportExceptions> ConsignmentExceptions { get; set; } = new List<cls_TMS_CNImportExceptions>();

        public cls_Debtor Customer { get; set; } = new cls_Debtor();
        public cls_TMS_ConsignmentCost ConsignmentCosts { get; set; } = new cls_TMS_ConsignmentCost();
        public string PricingDetail { get; set; } = "";
        /// <summary>
        /// Both builders are shared, not copied, by Clone, so text appended through a clone also
        /// appears on the source.
        /// </summary>
        public StringBuilder ExtraChargeCalcDescription { get; set; } = new StringBuilder();
        public StringBuilder ConsignmentCalcDescription { get; set; } = new StringBuilder();
        public string _Consignment_ReferenceSQL { get; set; } = "";

        /// <summary>
        /// Same 100-character validation rule and message as the other reference fields.
        /// </summary>
        [StringLength(100, ErrorMessage = "The {0} field has a maximum length of {1} characters.")]
        public string Job_Reference { get; set; } = "";

        /// <summary>
        /// Shared by a clone and its source, since Clone does not replace it.
        /// </summary>
        public List<long> DeletedReadings { get; set; } = new List<long>();
        public string PODImageFilename { get; set; } = "";
        public string ExternalNo { get; set; } = "";
        public string ExternalID { get; set; } = "";
        public string CarrierLabelFileName { get; set; } = "";

        // Other properties
        public string _SenderAreaCode { get; set; } = "";
        public string _SenderAreaDescription { get; set; } = "";
        public string _ReceiverAreaCode { get; set; } = "";
        public string _ReceiverAreaDescription { get; set; } = "";
        public string _ChargeZoneCode { get; set; } = "";
        public string _TransportModeCode { get; set; } = "";
        public string _FromDeliveryZoneCode { get; set; } = "";
        public string _FromDeliveryZoneDesc { get; set; } = "";
        public string _ToDeliveryZoneCode { get; set; } = "";
        public string _ToDeliveryZoneDesc { get; set; } = "";
        public string _FromDepotCode { get; set; } = "";
        public string _FromDepotDesc { get; set; } = "";
        public string _ToDepotCode { get; set; } = "";
        public string _ToDepotDesc { get; set; } = "";
        public string _SealNo { get; set; } = "";

        /// <summary>
        /// Backing value for IsQuote. Setting this directly does not touch the lines; they pick up
        /// the new value only on the next IsQuote get or set or a direct call to
        /// SetLineQuoteValues.
        /// </summary>
        public bool _IsQuote { get; set; } = false;
        public bool _SenderAreaIsPreforwarding { get; set; } = false;
        public long _SenderAreaPreForwarderID { get; set; } = 0;
        public bool _SenderAreaIsDepot { get; set; } = false;
        public YesNoType _SenderDirectDeliveryFlag { get; set; } = YesNoType.No;
        public bool _ReceiverAreaIsOnforwarding { get; set; } = false;
        public long _ReceiverAreaOnForwarderID { get; set; } = 0;
        public bool _ReceiverAreaIsDepot { get; set; } = false;

        /// <summary>
        /// Defaults to Booked, as does the previous-status value below; both are eConsignOperStatus
        /// values, the type CanChangeOperStatusTo works with.
        /// </summary>
        public eConsignOperStatus _PhysicalStatusValue { get; set; } = eConsignOperStatus.Booked;
        public eConsignOperStatus _PrevPhysicalStatusValue { get; set; } = eConsignOperStatus.Booked;
        public decimal _OnforwardingSubTotal { get; set; } = 0;
        public decimal _PricedWeight { get; set; } = 0; // A calculated weight for pricing
        public int _OrigAutoPickup { get; set; } = 0;
        public int _OrigAutoDelivery { get; set; } = 0;
        public long _OrigPhysicalStatusID { get; set; } = 0;
        public long _OrigFinancialStatusID { get; set; } = 0;
        public long _OrigFreightTypeID { get; set; } = 0;
        public long _OrigDeliveryDepotID { get; set; } = 0;
        public int _OrigDirectDelivery { get; set; } = 0;
        public int _OrigUsingActualDimensionsFlag { get; set; } = 0;
        public long _CNRegisterID { get; set; } = 0;
        public long _FromDeliveryZoneID { get; set; } = 0;
        public long _ToDeliveryZoneID { get; set; } = 0;
        public bool _TransportMode_IgnoreLinesForPricing { get; set; } = false;
        public long _TransportMode_ExtraChargeID { get; set; } = 0;
        public long _ChargeTypePricingCodeID { get; set; } = 0;
        public long _ContainerID { get; set; } = 0;
        public bool _DefaultReference { get; set; } = false;
        public bool _SaveConsignmentPallet { get; set; } = false; // Set to True if saving from Booking Screen
        public bool _UseSenderReceiverDepot { get; set; } = false;     // Set to True if saving from Booking Screen
        public long _ReceiverFreightTypeID { get; set; } = 0;
        public bool _UseSuppliedConsignmentNo { get; set; } = false;
        public bool _UseRevenueLines { get; set; } = false;  // If set, recalc will use the revenue lines rather than the extracharge & consignment cost lines
        public bool _BulkRepriceConsignment { get; set; } = false;

        public bool _IsFromSaving { get; set; } = false;
        public bool _IsSplit { get; set; } = false;

        public bool _ConstructingConsolidatedConsignment { get; set; } = false;

        /// <summary>
        /// Created per instance; Clone leaves it shared with the source, as it does _SubContractor.
        /// </summary>
        public cls_SenderReceiver _Receiver { get; set; } = new cls_SenderReceiver();
        public long _SubcontractorZoneID { get; set; } = 0;
        public long _CostCalculationMethodPID { get; set; } = 0;
        public long _ChargeAccountID { get; set; } = 0;
        public YesNoType _ChargeOverrideSubtotal { get; set; } = YesNoType.No;
        public cls_TMS_Subcontractor _SubContractor { get; set; } = new cls_TMS_Subcontractor();
        public bool _RebuildItems { get; set; } = false;

        public long _DirectManifestID { get; set; } = 0;
        public e_ManifestJobType _ManifestLineManifestType { get; set; } = e_ManifestJobType.Delivery;
        /// <summary>
        /// Defaults to -1, unlike the zero defaults of the other manifest IDs here.
        /// </summary>
        public long _ManifestIDToAddConsignTo { get; set; } = -1;
        public bool _CreateNewManifest { get; set; } = false;
        public string _NewManifestNumber { get; set; } = "";
        public long _ManifestVehicleTypeID { get; set; } = 0;
        public long _ManifestDriverID { get; set; } = 0;
        public long _ManifestSubcontractorID { get; set; } = 0;
        public long _ManifestFleetID { get; set; } = 0;
        public decimal _SubTotalBeforeCalc { get; set; } = 0;

        // Visibility properties
        public bool _ShowingDeclaredValues { get; set; } = false;

        // Import Properties
        public bool _ConsignmentInTransportPackage { set; get; } = false;
        public long _OrigSenderAreaID { get; set; } = 0;
        public long _OrigReceiverAreaID { get; set; } = 0;

        /// <summary>
        /// Replacing the three arrays' null defaults with empty arrays lets Clone call Clone on
        /// each of them for a fresh instance without a NullReferenceException.
        /// </summary>
        public cls_TMS_Consignment()
        {
            ConsignmentLines = new cls_TMS_ConsignmentLine[0];
            ExtraChargeLines = new cls_TMS_ConsignmentExtraCharges[0];
            DeletedLines = new long[0];
        }

        /// <summary>
        /// Returns a copy whose arrays and some lists are new containers, so adding, removing or
        /// replacing entries on the copy leaves the source's collections alone. The line, charge,
        /// pallet and container objects inside are the same instances, so editing one of them is
        /// seen by both.
        /// </summary>
        public object Clone()
        {
            // MemberwiseClone copies every field as is, so value members are independent from here
            // on while each reference member still points at the source's object until it is
            // replaced below.
            var ret_val = (cls_TMS_Consignment)MemberwiseClone();
            // Array Clone makes a new array of the same element references; the lines themselves
            // are not duplicated.
            ret_val.ConsignmentLines = (cls_TMS_ConsignmentLine[])ConsignmentLines.Clone();
            ret_val.ExtraChargeLines = (cls_TMS_ConsignmentExtraCharges[])ExtraChargeLines.Clone();
            // Uses the cost object's own Clone and casts the object result back; how deep that
            // copy goes is decided by that class.
            ret_val.ConsignmentCosts = (cls_TMS_ConsignmentCost)ConsignmentCosts.Clone();

            // A new list is filled from a temporary array copy of the source list and holds the
            // same pallet objects.
            ret_val.PalletDetail = new List<cls_TMS_ConsignmentPallet>();
            ret_val.PalletDetail.AddRange(PalletDetail.ToArray());

            // Same pattern without the intermediate array; AddRange copies the references into the
            // new list.
            ret_val.ContainerLines = new List<cls_TMS_ConsignmentContainer>();
            ret_val.ContainerLines.AddRange(ContainerLines);

            // DeletedLines holds longs, so the cloned array is fully independent; the new
            // DeletedItemLines list is likewise independent.
            ret_val.DeletedLines = (long[])DeletedLines.Clone();
            ret_val.DeletedItemLines = new List<long>();
            ret_val.DeletedItemLines.AddRange(DeletedItemLines);

            return ret_val;
        }

        /// <summary>
        /// Both accessors call SetLineQuoteValues, so reading IsQuote after ConsignmentLines has
        /// been replaced still pushes the current flag onto the new lines before returning it.
        /// </summary>
        public bool IsQuote
        {
            get
            {
                SetLineQuoteValues();
                return _IsQuote;
            }
            set
            {
                _IsQuote = value;
                // The flag is stored first so the push to the lines uses the new value.
                SetLineQuoteValues();
            }
        }

        /// <summary>
        /// Copies _IsQuote onto each line. With a null array it does nothing, and a null element
        /// inside the array would throw NullReferenceException.
        /// </summary>
        public void SetLineQuoteValues()
        {
            if (ConsignmentLines == null)
                return;

            // ToList takes a snapshot of the array to iterate. Assigning to a member of the loop
            // variable compiles only because the lines are reference types, so the change lands on
            // the stored line objects.
            foreach (var line in ConsignmentLines.ToList())
            {
                line._IsQuote = _IsQuote;
            }
        }

        /// <summary>
        /// A negative commodity ID, the default, sums Cubic over all lines; zero or above sums only
        /// lines with that CommodityID. For lines with Cubic 0.5 and 1.25 the result is 1.75; a
        /// null or empty line array returns 0.
        /// </summary>
        public decimal GetTotalCubic(long lCommodityID = -1)
        {
            if (ConsignmentLines != null && ConsignmentLines.Count() > 0)
            {
                decimal ret_val = 0;

                if (lCommodityID < 0)
                {
                    // The sum runs in the Cubic property's own numeric type, and only the total is
                    // converted to decimal.
                    ret_val = (decimal)ConsignmentLines.AsEnumerable().Sum(x => x.Cubic);
                }
                else
                {
                    ret_val = (decimal)ConsignmentLines.Where(cl => cl.CommodityID == lCommodityID).AsEnumerable().Sum(x => x.Cubic);
                }

                return ret_val;
            }
            return 0;
        }

        /// <summary>
        /// Returns the weight to price by. With no conversion factors it is the plain sum of line
        /// weights; otherwise the pricing method decides how line cubic, multiplied by a factor,
        /// competes with actual weight. A pricing method outside the four handled ones, given a
        /// non-empty dictionary, returns 0.
        /// </summary>
        public decimal GetTotalWeight(Dictionary<long, decimal> dicCubicConversionsByLine, int ePricingMethod = 0, long lCommodityID = -1)
        {
            decimal ret_val = 0;

            if (dicCubicConversionsByLine == null || dicCubicConversionsByLine.Count == 0)
            {
                if (ConsignmentLines != null && ConsignmentLines.Count() > 0)
                {
                    // Commodity filtering follows GetTotalCubic, written the other way round: zero
                    // or above selects one commodity, negative means all lines.
                    if (lCommodityID >= 0)
                    {
                        ret_val = (decimal)ConsignmentLines.Where(cl => cl.CommodityID == lCommodityID).AsEnumerable().Sum(x => x.Weight);
                    }
                    else
                    {
                        ret_val = (decimal)ConsignmentLines.AsEnumerable().Sum(x => x.Weight);
                    }
                }
            }
            else
            {
                // BUT don't use the cubic conversion for actual wehicles unless it is greater than the actual item weight!!!

                if (ePricingMethod == (int)eChargeTypePricingMethod.PricingPerKgOrCubicMetre ||
                    ePricingMethod == (int)eChargeTypePricingMethod.PricingPerKgCubicMetreSimple ||
                    ePricingMethod == (int)eChargeTypePricingMethod.PricingPerKgVehicleOnly)
                {
                    // In this branch a null or empty line array leaves the result at 0.
                    if (ConsignmentLines != null && ConsignmentLines.Count() > 0)
                    {
                        // The dictionary is keyed by the line's position in the full
                        // ConsignmentLines array, not by a line ID, so i counts every line,
                        // including those skipped by the commodity filter.
                        for (int i = 0; i <= ConsignmentLines.Count() - 1; i++)
                        {
                            var line = ConsignmentLines[i];
                            if (lCommodityID >= 0 && line.CommodityID != lCommodityID)
                                continue;
                            decimal convertedWeight = 0;

                            // When loop through the consignment lines the only key that gets populated
                            // is where the there are cubic values and default is not set and the cubic
                            // weight is matched
                            if (dicCubicConversionsByLine.Keys.Contains(i))
                            {
                                // Cubic times the line's factor, e.g. Cubic 2 with factor 250
                                // gives 500.
                                convertedWeight = (decimal)line.Cubic * dicCubicConversionsByLine[i];
                            }
                            // Each line adds the larger of converted and actual weight: 500
                            // converted against 300 actual adds 500, while a line with no factor
                            // keeps converted at 0 and adds its actual weight. That line plus an
                            // unfactored 120 kg line totals 620.
                            if (convertedWeight > (decimal)line.Weight)
                            {
                                ret_val += convertedWeight;
                            }
                            else
                            {
                                ret_val += (decimal)line.Weight;
                            }
                        }
                    }
                }
                else if (ePricingMethod == (int)eChargeTypePricingMethod.PricingPerKgOrCubicMetreAvg)
                {
                    // The average method chooses once for the whole consignment, not per line:
                    // total cubic times the mean factor is compared with total actual weight.
                    decimal totalActualWeight = 0;

                    if (ConsignmentLines != null && ConsignmentLines.Count() > 0)
                    {
                        if (lCommodityID >= 0)
                        {
                            totalActualWeight = (decimal)ConsignmentLines.Where(cl => cl.CommodityID == lCommodityID).AsEnumerable().Sum(x => x.Weight);
                        }
                        else
                        {
                            totalActualWeight = (decimal)ConsignmentLines.AsEnumerable().Sum(x => x.Weight);
                        }
                    }

                    decimal volweight = 0;
                    decimal volmet = 0;
                    // The mean covers every value in the dictionary, including factors for lines
                    // excluded by the commodity filter; the division cannot be by zero because
                    // this branch is reached only with at least one entry.
                    foreach (decimal w in dicCubicConversionsByLine.Values)
                    {
                        volweight += w;
                    }
                    volmet = volweight / dicCubicConversionsByLine.Count;

                    // Example: factors 200 and 300 average 250; a total cubic of 1.5 gives 375,
                    // below an actual weight of 400, so 400 is returned.
                    if (GetTotalCubic(lCommodityID) * volmet > totalActualWeight)
                    {
                        ret_val = GetTotalCubic(lCommodityID) * volmet;
                    }
                    else
                    {
                        ret_val = totalActualWeight;
                    }
                }
            }

            return ret_val;
        }

        /// <summary>
        /// Items are summed across all lines, with no commodity filter, and the total is cast to
        /// int; null or empty lines give 0.
        /// </summary>
        public int GetTotalItems()
        {
            if (ConsignmentLines != null && ConsignmentLines.Count() > 0)
            {
                return (int)ConsignmentLines.AsEnumerable().Sum(x => x.Items);
            }
            return 0;
        }

        /// <summary>
        /// Same as GetTotalItems but over Pallets.
        /// </summary>
        public int GetTotalPallets()
        {
            if (ConsignmentLines != null && ConsignmentLines.Count() > 0)
            {
                return (int)ConsignmentLines.AsEnumerable().Sum(x => x.Pallets);
            }
            return 0;
        }

        /// <summary>
        /// Returns true when the status is unchanged. Otherwise only OnForward can be granted; a
        /// request for Deleted or any other status returns false.
        /// </summary>
        public static bool CanChangeOperStatusTo(eConsignOperStatus eCurrentOpStatus, eConsignFinStatus eCurrentFinStatus, eConsignOperStatus eDesiredNewStatus)
        {
            // Checked before the switch, so Deleted to Deleted returns true even though a move to
            // Deleted is otherwise refused.
            if (eCurrentOpStatus == eDesiredNewStatus)
                return true;

            switch (eDesiredNewStatus)
            {
                case eConsignOperStatus.Deleted:
                    {
                        return false;
                    }
                case eConsignOperStatus.OnForward:
                    {
                        // && binds tighter than ||, so this reads: current is Deleted, or lies
                        // between Booked and OnBoard inclusive, or is InComplete. The range test
                        // compares the enums' underlying numbers, so it depends on the order of
                        // values in eConsignOperStatus.
                        if (eCurrentOpStatus == eConsignOperStatus.Deleted || eCurrentOpStatus >= eConsignOperStatus.Booked && eCurrentOpStatus <= eConsignOperStatus.OnBoard || eCurrentOpStatus == eConsignOperStatus.InComplete)
                        {
                            // The financial status must also fall between Unpriced and
                            // PreForwarded by underlying value; outside that range the break leads
                            // to false.
                            if (eCurrentFinStatus >= eConsignFinStatus.Unpriced && eCurrentFinStatus <= eConsignFinStatus.PreForwarded)
                            {
                                return true;
                            }
                        }
                        break;
                    }
            }

            return false;
        }

        /// <summary>
        /// The same status returns true. Otherwise Unpriced can be reached only from Estimated, and
        /// Estimated only from Priced or Unpriced; every other target is refused.
        /// </summary>
        public static bool CanChangeFinStatusTo(eConsignFinStatus eCurrentFinStatus, eConsignFinStatus eDesiredNewStatus)
        {
            if (eCurrentFinStatus == eDesiredNewStatus)
                return true;

            switch (eDesiredNewStatus)
            {
                case eConsignFinStatus.Unpriced:
                    {
                        if (eCurrentFinStatus == eConsignFinStatus.Estimated)
                        {
                            return true;
                        }
                        break;
                    }
                case eConsignFinStatus.Estimated:
                    {
                        // Refuses moving to Estimated once the consignment is ReadyForInvoice,
                        // Invoiced or PreForwarded; a current status named in neither test also
                        // ends in false.
                        if (eCurrentFinStatus == eConsignFinStatus.ReadyForInvoice || eCurrentFinStatus == eConsignFinStatus.Invoiced || eCurrentFinStatus == eConsignFinStatus.PreForwarded)
                            return false;
                        if (eCurrentFinStatus == eConsignFinStatus.Priced || eCurrentFinStatus == eConsignFinStatus.Unpriced)
                            return true;
                        break;
                    }
            }

            return false;
        }
    }
}
