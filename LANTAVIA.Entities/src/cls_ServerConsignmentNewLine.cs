/*
 * Holds one line to be added to a consignment: line number as text, product, reference,
 * description, commodity, freight type, units of measure and a server queue ID.
 */
namespace LANTAVIA.Entities
{
    public class cls_ServerConsignmentNewLine
    {
        public long ID { get; set; }
        public string LineNumber { get; set; } = "";
        public long ConsignmentID { get; set; }
        public long ServerConsignmentLineID { get; set; }
        public long ProductID { get; set; }
        public string Reference { get; set; } = "";
        public string Description { get; set; } = "";
        public long CommodityID { get; set; }
        public long FreightTypeID { get; set; }
        public long ProdAltUOMID { get; set; }
        public long UOMID { get; set; }
        public long ServerQueueID { get; set; }
    }
}
