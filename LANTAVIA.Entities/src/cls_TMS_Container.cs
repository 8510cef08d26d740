/*
 * Describes one container: type, number, description, weight, creation and update audit fields, a
 * linked consignment and a CustomerContainer value. Active is an int defaulting to 1, not a
 * YesNoType as in several other classes here.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_Container
    {
        #region Variables Region
        public long ID { get; set; }
        public long ContainerTypeID { get; set; }
        public string ContainerNo { get; set; } = "";
        public string Description { get; set; } = "";
        public int Active { get; set; } = 1;
        public DateTime CreatedDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public long CreatedBy { get; set; }
        public long LastUpdatedBy { get; set; }
        public long ConsignmentID { get; set; }
        public long Weight { get; set; }
        public int CustomerContainer { get; set; }

        //Used for UI Purposes
        public long _DepotID { get; set; }
        public long _SenderReceiverID { get; set; }
        #endregion
    }

}
