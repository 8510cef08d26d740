/*
 * Flat, text-only company details where state and country are plain strings rather than IDs. Every
 * field starts as an empty string, and no sync attributes apply.
 */
namespace LANTAVIA.Entities
{
	public class cls_CompanyPrintInfo
    {
        #region ----- Attributes ------------------------------------------------------------------------------------
            public string Name { get; set; } = "";
            public string Address { get; set; } = "";
            public string Suburb { get; set; } = "";
            public string State { get; set; } = "";
            public string PostCode { get; set; } = "";
            public string Country { get; set; } = "";
            public string ABN { get; set; } = "";
            #endregion
    }
}
