using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{  
    //***For TMS Agents***
    public class cls_TMS_CNReattempts
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public eCNReattemptOption ReattemptOption { get; set; }
        /// <summary>
        /// Parse with the exact day-first pattern, where the first two digits are the day. An empty
        /// string means no date was given.
        /// </summary>
        public String ReattemptDate { get; set; } = "";  //This is Optional - in String Format dd/MM/yyyy. To populate a class, convert it to DateTime
        public Int64 ReasonID { get; set; }
        public double ChargeAmount { get; set; }
        public Int64 UserID { get; set; }
    }
}
