/*
 * Data record for a revenue amount on a consignment, by line type, depot and revenue
 * classification on a date, with underscore description fields and a deletion marker.
 */
using System;


namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentRevenue: ICloneable
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public Int64 LineTypeID { get; set; }
        public Int64 _LineTypeEnum { get; set; }
        public String _LineTypeDesc { get; set; }
        public Int64 DepotID { get; set; }
        public Int64 RevenueClassificationID { get; set; }
        public Double Amount { get; set; }
        public DateTime RevenueDate { get; set; }
        public String _DepotDesc { get; set; }
        public String _RevenueClassificationDesc { get; set; }
        public bool _IsDeleted { get; set; }            //Not Saved, used by client only
        /// <summary>
        /// Members are values or strings, so this shallow copy is independent and carries
        /// _IsDeleted as set on the original.
        /// </summary>
        public object Clone() => this.MemberwiseClone();
    }
}
