/*
 * Gives a flat debtor row for grid display; Browsable(false) keeps ID out of the visible columns.
 */
using System.ComponentModel;

namespace LANTAVIA.Entities
{
    public class cls_POSDebtor_Grid
    {
        [Browsable(false)]
        public Int64 ID { get; set; }
        public string DebtorNo { get; set; } = "";
        public string DebtorName { get; set; } = "";
        public string Postcode { get; set; } = "";
        public string Suburb { get; set; } = "";
    }
}
