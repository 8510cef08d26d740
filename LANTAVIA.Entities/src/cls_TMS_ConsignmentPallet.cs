/*
 * Records pallet quantities in, out and exchanged, as doubles, for a consignment with one pallet
 * company, plus a transfer number.
 */
namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentPallet
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long PalletCompanyID { get; set; }
        public double QtyIn { get; set; }
        public double QtyOut { get; set; }
        public double QtyExchange { get; set; }

        public string PalletTransferNo { get; set; } = "";
    }

}
