/*
 * Links a stock reorder to one document by ID and type; _DocumentTypeTable starts as an empty
 * string.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_StockReOrderDocuments
    {
        public long ID { get; set; }
        public long StockReOrderID { get; set; }
        public long DocumentID { get; set; }
        public long DocumentTypeID { get; set; }

        public string _DocumentTypeTable { get; set; } = "";
        public cls_StockReOrderDocuments()
        {
        }
    }
}
