/*
 * Defines one delivery run of a depot: code, description, notes, the do-not-schedule flag,
 * subcontractor, auto-manifest time window, cut-off settings and business days in advance. It also
 * owns child lists of run days, postcodes, areas and sender/receivers, declared as public fields
 * set to empty lists, so a new instance never has them null, though a caller can replace them.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_DeliveryRun
    {
        public long ID { get; set; }
        public long DepotID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public YesNoType DoNotScheduleFlag { get; set; }
        public long SubcontractorID { get; set; }
        public DateTime AutoManifestTimeFrom { get; set; }
        public DateTime AutoManifestTimeTo { get; set; }
        public DateTime CutOffTime { get; set; }
        public bool NextDayCutOffFlag { get; set; }
        public long BusinessDaysInAdvance { get; set; }
        /// <summary>
        /// _NextAvailDate is a public field, not a property, with no initial value, so it starts as
        /// DateTime.MinValue.
        /// </summary>
        public DateTime _NextAvailDate;

        public List<cls_DeliveryRunDay> DeliveryRunDays = new List<cls_DeliveryRunDay>();
        public List<cls_DeliveryRunPostCode> DeliveryRunPostCodes = new List<cls_DeliveryRunPostCode>();
        public List<cls_DeliveryRunArea> DeliveryRunAreas = new List<cls_DeliveryRunArea>();
        public List<cls_DeliveryRunSenderReceiver> DeliveryRunSenderReceivers = new List<cls_DeliveryRunSenderReceiver>();
    }
}
