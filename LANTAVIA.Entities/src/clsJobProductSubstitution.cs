/*
 * Holds one proposed product swap on a job. The plain ID fields give the current product, material
 * and colour, and the ChangeTo fields give the replacement. Two flags record that no substitute
 * was found or that stock was short. The string fields start empty rather than null.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class clsJobProductSubstitution
    {
        public long JobID { get; set; }

        public long JobStatusID { get; set; }

        public long JobProcessID { get; set; }

        public long ProductID { get; set; }

        public long ProductColourObjectID { get; set; }

        public long ProductMaterialID { get; set; }

        public long ProductColourID { get; set; }

        public long ChangeToProductID { get; set; }

        public long ChangeToProductColourObjectID { get; set; }

        public long ChangeToProductMaterialID { get; set; }

        public long ChangeToProductColourID { get; set; }

        public bool bSubstituteNotFound { get; set; }

        public bool bInsufficientStock { get; set; }

        #region "Display" only fields
        public string JobNumber { get; set; } = "";

        public string ProductCode { get; set; } = "";

        public string ProductDescription { get; set; } = "";

        public string ChangeToProductCode { get; set; } = "";

        public string ChangeToProductDescription { get; set; } = "";
        #endregion
    }
}
