/*
 * One counted entry in a till register float, mapped to the TillRegisterFloat table for sync. It
 * records the register, denomination and payment method, a quantity and an amount, a
 * closing-balance flag, and the users who updated and approved it.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("TillRegisterFloat", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_TillRegisterFloat : cls_Sync
    {
        /// <summary>
        /// The local ID is the only member excluded from sync.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// The register is synced through a GUID lookup on TillRegister, while denomination and
        /// payment method go through PARAM, with DENOMINATION and TENDER_TYPE named as dependants.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_TillRegister", GUIDLookup = true, GUIDLookupTable = "TillRegister")]
        public long TillRegisterID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "Param.DENOMINATION", GUIDLookup = true, GUIDLookupTable = "PARAM")]
        public long DenominationID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "Param.TENDER_TYPE", GUIDLookup = true, GUIDLookupTable = "PARAM")]
        public long PaymentMethodID { get; set; }
        /// <summary>
        /// Quantity starts at 0.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public long Quantity { get; set; } = 0;
        [cls_Sync.Field(Sync = true)]
        public YesNoType IsClosingBalance { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// UpdatedBy and ApprovedBy both go through a GUID lookup on the User table.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long UpdatedBy { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long ApprovedBy { get; set; }
        [cls_Sync.Field(Sync = true)]
        public decimal Amount { get; set; }
        /// <summary>
        /// Reference is the one nullable member and starts null.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public string? Reference { get; set; }
    }
}
