/*
 * Holds a pallet total and the pallet company; the decimal quantity allows fractional counts.
 */
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_ManifestPalletDetail
    {
        public decimal TotalPalletQty { get; set; } = 0;
        public string PalletCompany { get; set; } = "";
    }
}
