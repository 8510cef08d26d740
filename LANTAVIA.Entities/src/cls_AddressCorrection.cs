/*
 * Entity that pairs an address as entered (name, address, suburb, postcode, state and country
 * codes) with corrected values in the Fix properties. It does not derive from cls_Sync, so no sync
 * attributes apply to it.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Address Corrections business entity class that maps to the [Audit_AddressCorrections] table
    /// </summary>
    public class cls_AddressCorrection
    {

        #region ----- Attributes ------
        public long ID { get; set; }
        public string Name { get; set; } = "";
        public string Address { get; set; } = "";
        public string Suburb { get; set; } = "";
        public string PostCode { get; set; } = "";
        public string StateCode { get; set; } = "";
        public string CountryCode { get; set; } = "";


        /// <summary>
        /// The corrected state and country are held as IDs, while the original values hold codes.
        /// </summary>
        public long StateIDFix { get; set; }
        public long CountryIDFix { get; set; }
        public string NameFix { get; set; } = "";
        public string AddressFix { get; set; } = "";
        public string SuburbFix { get; set; } = "";
        public string PostCodeFix { get; set; } = "";
        /// <summary>
        /// Defaults to Be_Yes, so a newly built correction starts active.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Be_Yes;
        public DateTime LastUpdated { get; set; }

        //Extra Attribute fields
        public string _StateFixCode { get; set; } = "";
        /// <summary>
        /// Holds the code and description that go with StateIDFix, and the two fields below do the
        /// same for CountryIDFix.
        /// </summary>
        public string _StateFixDescription { get; set; } = "";
        public string _CountryFixCode { get; set; } = "";
        public string _CountryFixDescription { get; set; } = "";
        #endregion
        #region ----- Constructors -----
        public cls_AddressCorrection()
        {

        }
        #endregion
    }
}
