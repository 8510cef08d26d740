/*
 * Models one transport manifest as a flat record of IDs, times, odometer readings, costs and
 * flags, plus lists of its containers, extra costs, fleet, drivers, times, delivery runs and
 * depots. Underscore-prefixed members hold codes, descriptions, previous status values, capacities
 * and totals next to the plain fields. Clone builds a copy whose container, extra cost, fleet and
 * previous-container lists are new lists, while every other member, including the remaining lists,
 * is copied as MemberwiseClone copies it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_Manifest
    {
        public long ID { get; set; }
        public string ManifestNumber { get; set; } = "";
        public DateTime DateEntered { get; set; }
        public long FromDepotID { get; set; }
        public long ToDepotID { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// DateTime fields left unset hold DateTime.MinValue, not null.
        /// </summary>
        public DateTime EstStartDateTime { get; set; }
        public DateTime EstFinishDateTime { get; set; }
        public DateTime ActStartDateTime { get; set; }
        public DateTime ActFinishDateTime { get; set; }
        public int StartOdometer { get; set; }
        public int FinishOdometer { get; set; }
        public long RouteCodeID { get; set; }
        public long VehicleTypeID { get; set; }
        public long LoadTypeID { get; set; }
        public long DriverID { get; set; }
        public long DebtorID { get; set; }
        public long FleetID { get; set; }
        public long TruckID { get; set; }
        public string LoadedBy { get; set; } = "";
        public string SealNumber { get; set; } = "";
        public long SubcontractorID { get; set; }
        public double SubcontractorCost { get; set; }
        public string SubcontractorRegNo { get; set; } = "";
        public string SubcontractorInvoiceRef { get; set; } = "";
        public string Vessel { get; set; } = "";
        public long CarrierID { get; set; }
        public double CarrierCost { get; set; }
        public double ManifestKilometres { get; set; }
        public double ManifestHours { get; set; }
        public DateTime LastUpdated { get; set; }
        public int FromLocationType { get; set; }
        public int ToLocationType { get; set; }
        public long FinancialStatusID { get; set; }
        /// <summary>
        /// YesNoType members start at the enum's zero value until set.
        /// </summary>
        public YesNoType OverrideCarrierCost { get; set; }
        public YesNoType OverrideSubCost { get; set; }
        /// <summary>
        /// TotalCosts and InvoicedTotal are double while TotalRevenue is decimal, so comparing or
        /// adding them needs an explicit conversion.
        /// </summary>
        public double TotalCosts { get; set; }
        public long CarrierInvoiceID { get; set; }
        public string CarrierInvoiceRef { get; set; } = "";
        public YesNoType IsParent { get; set; }
        public long ParentID { get; set; }
        public long DeliveryRunID { get; set; }
        public YesNoType BulkSlipPrintNeededFlag { get; set; }
        public double ChargedHours { get; set; }
        public long EnteredByID { get; set; }
        public long UpdatedByID { get; set; }
        public YesNoType IsDriverToldStartTime { get; set; }
        public YesNoType PrintedFlag { get; set; }
        public int PrintCount { get; set; }
        public YesNoType LabelsVerifiedFlag { get; set; }
        public YesNoType SentToCarrierFlag { get; set; }
        public string Note { get; set; } = "";
        /// <summary>
        /// Has no initializer, so unlike the other strings it is null until assigned.
        /// </summary>
        public string ExternalReference { get; set; }
        public DateTime DateCreated { get; set; }
        public YesNoType ExportedToFleetManager { get; set; }
        public long CreditorInvoiceID { get; set; }
        public YesNoType ScanIntoDepotCompleteFlag { get; set; }
        public double InvoicedTotal { get; set; }
        public YesNoType FullyInvoicedFlag { get; set; }
        public YesNoType SPAEmailedFlag { get; set; }
        public long AltToDepotID { get; set; }
        public DateTime LastActivity { get; set; }
        public int PDAUserCount { get; set; }
        public decimal TotalRevenue { get; set; }
        public DateTime TotalRevenueUpdated { get; set; }
        /// <summary>
        /// Returns a copy that can gain or lose entries in the four rebuilt lists without changing
        /// this manifest's lists.
        /// </summary>
        public cls_TMS_Manifest Clone()
        {
            // MemberwiseClone copies every field shallowly and keeps the runtime type, so cloning
            // a cls_TMS_ManifestTemplate yields a template with its template fields copied.
            cls_TMS_Manifest manClone = (cls_TMS_Manifest)MemberwiseClone();
            // Copying through ToArray into a new list gives the clone its own list, but the
            // container and extra cost objects inside are the same instances, so editing one
            // container's ContainerNo shows in both manifests.
            manClone.ManifestContainers = new List<cls_TMS_ManifestContainer>();
            // Throws NullReferenceException if ManifestContainers was set to null; the same holds
            // for the other three lists copied below.
            manClone.ManifestContainers.AddRange(ManifestContainers.ToArray());
            manClone.ManifestExtraCosts = new List<cls_TMS_ManifestExtraCost>();
            manClone.ManifestExtraCosts.AddRange(ManifestExtraCosts.ToArray());           
            manClone.ManifestFleet = new List<cls_TMS_ManifestFleet>();
            manClone.ManifestFleet.AddRange(ManifestFleet.ToArray());
            // The _PrevManifestContainers list is rebuilt the same way, so later adds to either
            // manifest's list stay separate.
            manClone._PrevManifestContainers = new List<cls_TMS_ManifestContainer>();
            manClone._PrevManifestContainers.AddRange(_PrevManifestContainers.ToArray());
            return manClone;
        }

        public List<cls_TMS_ManifestContainer> ManifestContainers { get; set; } = new List<cls_TMS_ManifestContainer>();
        public List<cls_TMS_ManifestExtraCost> ManifestExtraCosts { get; set; } = new List<cls_TMS_ManifestExtraCost>();
        public List<cls_TMS_ManifestFleet> ManifestFleet { get; set; } = new List<cls_TMS_ManifestFleet>();
        /// <summary>
        /// ManifestDriver, ManifestTimes, DeliveryRuns and ManifestDepot are not rebuilt by Clone,
        /// so a clone shares these list objects with the original and an Add on one appears in
        /// both.
        /// </summary>
        public List<cls_TMS_ManifestDriver> ManifestDriver { get; set; } = new List<cls_TMS_ManifestDriver>();
        public List<cls_TMS_ManifestTimes> ManifestTimes { get; set; } = new List<cls_TMS_ManifestTimes>();
        public List<cls_TMS_ManifestDeliveryRun> DeliveryRuns { get; set; } = new List<cls_TMS_ManifestDeliveryRun>();
        public List<cls_TMS_ManifestDepot> ManifestDepot { get; set; } = new List<cls_TMS_ManifestDepot>();

        public List<cls_TMS_ManifestContainer> _PrevManifestContainers { get; set; } = new List<cls_TMS_ManifestContainer>();
     
        public string _FromDepotCode { get; set; } = "";
        public string _FromDepotDescription { get; set; } = "";
        public string _ToDepotCode { get; set; } = "";
        public string _ToDepotDescription { get; set; } = "";
        public string _StatusCode { get; set; } = "";
        public string _StatusDescription { get; set; } = "";
        public string _VehicleTypeCode { get; set; } = "";
        public string _VehicleTypeDescription { get; set; } = "";
        public string _LoadTypeCode { get; set; } = "";
        public string _LoadTypeDescription { get; set; } = "";
        public string _DriverNo { get; set; } = "";
        public string _DriverName { get; set; } = "";
        public string _LinkedFleetCode { get; set; } = "";
        public string _LinkedFleetDescription { get; set; } = "";
        public string _LinkedFleetFleetNumbers { get; set; } = "";
        public string _TruckCode { get; set; } = "";
        public string _TruckDescription { get; set; } = "";
        public string _TruckRegistrationNo { get; set; } = "";
        public string _TruckVehicleType { get; set; } = "";
        public string _TruckLicenceTypeRequired { get; set; } = "";
        public double _StatusNumeric { get; set; }
        /// <summary>
        /// Sits beside StatusID with the same type, so current and previous status IDs can be
        /// compared directly.
        /// </summary>
        public long _PrevStatusID { get; set; }
        public double _PrevStatusNumeric { get; set; }
        /// <summary>
        /// Not rebuilt by Clone either, so the clone and the original share this list.
        /// </summary>
        public List<cls_TMS_ManifestConsignmentCost> _ManifestConsignmentCosts { get; set; } = new List<cls_TMS_ManifestConsignmentCost>();
        public bool _LoadType_SpecifyQtyRequired { get; set; }
        /// <summary>
        /// Capacities are long while _TotalWeight is decimal; comparing them converts the long to
        /// decimal implicitly.
        /// </summary>
        public long _LinkedFleetWeightCapacity { get; set; }
        public long _TruckWeightCapacity { get; set; }
        public decimal _TotalWeight { get; set; }
        public decimal _TotalCubic { get; set; }
        public bool _UpdateDocumentDeliveryDates { get; set; }

    }
}
