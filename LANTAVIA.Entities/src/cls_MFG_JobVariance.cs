/*
 * Records one change to a job's material line, pairing the old product and quantity with
 * NewProductID and NewQuantity. It also holds the reason, the dates, who made the change and a
 * variation type. The underscore members hold looked-up codes, descriptions, units and item flags
 * for both the old and the new product.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_JobVariance
    {
        public long ID { get; set; }

        public long JobID { get; set; }

        /// <summary>
        /// The explicit 0 is the default a long already has, so a variance with no old product
        /// keeps ProductID at 0.
        /// </summary>
        public long ProductID { get; set; } = 0;

        public long NewProductID { get; set; }

        public DateTime DateChanged { get; set; }

        public double Quantity { get; set; }

        public long ReasonID { get; set; }

        public string ReasonDesc { get; set; } = "";

        public double NewQuantity { get; set; }

        public DateTime DateRequired { get; set; }

        public long UserID { get; set; }

        public long EmployeeID { get; set; }

        public int PrintVersion { get; set; }

        public int VariationType { get; set; }

        public double AmountAllocated { get; set; }


        #region 'Hidden' variables 
        public string _ProductCode { get; set; }

        public string _ProductDesc { get; set; }

        public string _NewProductCode { get; set; }

        public string _NewProductDesc { get; set; }

        public long _UOMID { get; set; }

        public string _UOMCode { get; set; }

        public string _UOMDesc { get; set; }

        public long _NewUOMID { get; set; }

        public string _NewUOMCode { get; set; }

        public string _NewUOMDesc { get; set; }

        public int _MakeItem { get; set; }     //Enumerations.YesNoType

        public int _NewMakeItem { get; set; }  //Enumerations.YesNoType

        public int _NonInventoryItem { get; set; }  //Enumerations.YesNoType

        public int _NewNonInventoryItem { get; set; }  //Enumerations.YesNoType
        #endregion
    }
}
