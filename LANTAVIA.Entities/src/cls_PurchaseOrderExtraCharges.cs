/*
 * Holds one extra charge on a purchase order: the charge key, priority, quantity, rate, tax and
 * totals in both order and local amounts. The Table attribute names the PurchaseOrderExtraCharges
 * table with IsSync set. Each member's Field attribute gives its Sync flag, and the keys carry
 * GUID lookup settings. ID and the underscore-prefixed code and description are the members marked
 * Sync = false. Clone returns a field-by-field copy.
 */
using static LANTAVIA.Entities.cls_Sync;
using LANTAVIA;
using System;

namespace LANTAVIA.Entities
{
    [Table("PurchaseOrderExtraCharges", SyncType = "LANTAVIA.Entities.cls_Sync", IsSync = true)]
    public class cls_PurchaseOrderExtraCharges : cls_Sync
    {
        [Field(Sync = false)]
        public long ID { get; set; }
        [Field(Sync = true , DependantClass = "LANTAVIA.Entities.cls_PurchaseOrder", GUIDLookup = true , GUIDLookupTable = "PurchaseOrder")]
        public long PurchaseOrderID { get; set; }
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ExtraCharge", GUIDLookup = true, GUIDLookupTable = "ExtraCharge")]
        public long ChargeID { get; set; }
        [Field(Sync = true)]
        public String Comment { get; set; } = "";
        [Field(Sync = true)]
        public int ChargePriority { get; set; }
        [Field(Sync = true)]
        public int ChargeQuantity { get; set; }
        [Field(Sync = true, GUIDLookup =true ,GUIDLookupTable ="PARAM", DependantClass ="Param.TAX")]
        public long ChargeTaxID { get; set; }
        [Field(Sync = true)]
        public double TaxRate { get; set; }
        [Field(Sync = true)]
        public double Tax { get; set; }
        [Field(Sync = true)]
        public double ChargeTotal { get; set; }
        [Field(Sync = true)]
        public int ManualOverride { get; set; }
        /// <summary>
        /// ChargeRate is decimal while ChargeTotal, Tax and LocalChargeTotal are double, so
        /// arithmetic between them needs an explicit conversion.
        /// </summary>
        [Field(Sync = true)]
        public decimal ChargeRate { get; set; }
        [Field(Sync = true, GUIDLookup =true , GUIDLookupTable ="PARAM", DependantClass ="Param.UNIT_OF_MEASURE")]
        public long ChargeUOMID { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_GROUP")]
        public long ProductGroupID { get; set; }
        [Field(Sync = false)]
        public string _ChargeCode { get; set; } =  "";
        [Field(Sync = false)]
        public string _ChargeDesc { get; set; } = "";
        [Field(Sync = true)]
        public double LocalChargeTotal { get; set; }


        /// <summary>
        /// The members declared in this class are all value types or strings, so changing them on
        /// the copy leaves this charge unchanged. Inherited members are copied the same shallow
        /// way.
        /// </summary>
        public cls_PurchaseOrderExtraCharges Clone()
        {
            return (cls_PurchaseOrderExtraCharges)this.MemberwiseClone();
        }
    }
    
}
