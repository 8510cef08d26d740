/*
 * Records one scrap entry on a job: product, quantity, reason ID and text, who entered it and
 * when. _UOMID and _NonInventoryItem carry extra working values.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_JobScrap
    {
        public long ID { get; set; }

        public DateTime ScrapDate { get; set; }

        public long ProductID { get; set; }

        public double Quantity { get; set; }

        public long ReasonID { get; set; }

        public string ReasonDesc { get; set; } = "";

        public long UserID { get; set; }

        public long EmployeeID { get; set; }

        public DateTime DateEntered { get; set; }

        public long JobID { get; set; }


        #region 'Hidden' variables

        public long _UOMID { get; set; }

        public int _NonInventoryItem { get; set; }  //Enumerations.YesNoType

        #endregion
    }
}
