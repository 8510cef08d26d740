/*
 * Holds one DG entry of a consignment line: class and subsidiary class IDs, weight,
 * limited-quantity flag, class text, UNID number, shipping description, pack group and a deletion
 * marker; DGShippingDesc starts null.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentLineDG
    {
        public long ID { get; set; }
        public long ConsignmentLineID { get; set; }
        public long DGClassID { get; set; }
        public decimal DGWeight { get; set; }
        public YesNoType LimitedDGQuantityFlag { get; set; }
        public long SubsidiaryDGClassID { get; set; }
        public string DGClass { get; set; } = "";
        public string DGUNIDNumber { get; set; } = "";
        public string DGShippingDesc { get; set; }
        public long DGPackGroupID { get; set; }
        public bool _IsDeleted { get; set; }
    }
}
