/*
 * Places one container on a consignment item line, with pickup and return offsite types, a dehire
 * due date, and direct-delivery, pickup and drop-off flags with their sender and receiver IDs.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentContainer
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long CNItemLineID { get; set; }
        public long ContainerID { get; set; }
        public long PickupOffsiteTypeID { get; set; }
        public long ReturnOffsiteTypeID { get; set; }
        public DateTime DehireDueDate { get; set; }
        public YesNoType DirectDeliveryFlag { get; set; }
        public long PickupSenderID { get; set; }
        public YesNoType PickupDirectFlag { get; set; }
        public long DropOffReceiverID { get; set; }
        public YesNoType DropOffDirectFlag { get; set; }
        /// <summary>
        /// The underscore-prefixed members add a deleted marker plus _OrigContainerID, which can
        /// hold a container ID separately from ContainerID, and the container's type and number.
        /// </summary>
        public bool _Deleted { get; set; }
        public long _OrigContainerID { get; set; }
        public long _ContainerTypeID { get; set; }
        public string _ContainerNo { get; set; } = "";
    }
}
