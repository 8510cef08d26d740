/*
 * Holds a container record and its content lines, each cls_VALLATRO_ContainerLine naming a product
 * and a Decimal quantity tied back by ContainerID. The underscore members hold product and unit
 * display values. Unlike the list members in the pick job entities, ContainerLines is an array
 * with no initializer, so it stays null until assigned and callers must check before iterating.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_Container
    {
        //Fields of Container. Ref: LANTAVIA_VALLATRO_Container
        public long ID { get; set; } = 0;
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public string Type { get; set; } = "";
        /// <summary>
        /// Capacity and line Quantity are Decimal, while the pick job quantities are double, so a
        /// value must be converted when the two are mixed.
        /// </summary>
        public Decimal Capacity { get; set; } = 0;
        public long ProductID { get; set; } = 0;
        public DateTime LastUpdated { get; set; } = DateTime.MinValue;
        public int Active { get; set; } = 0;
        public YesNoType KiloCapacityFlag { get; set; } = YesNoType.No;
        public cls_VALLATRO_ContainerLine[] ContainerLines { get; set; }
    }

    public class cls_VALLATRO_ContainerLine
    {
        //Fields of Container Line. Ref: LANTAVIA_VALLATRO_ContainerLine
        public long ID { get; set; } = 0;
        public long ProductID { get; set; } = 0;
        public Decimal Quantity { get; set; } = 0;
        public long ContainerID { get; set; } = 0;
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public long _TraceabilityID { get; set; } = 0;
        public long _UOMID { get; set; } = 0;
        public int _NonInventory { get; set; } = 0;
        public string _ProductShortDesc { get; set; } = "";
    }
}
