/*
 * Holds one completed question set: the manifest, driver, vehicle type, fleet and trip plan it
 * relates to, latitude and longitude, the user, the answer time and a signature image that stays
 * null until assigned.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_QAAnswer] table.
    /// </summary>
    public class cls_TMS_QAAnswer
    {
        public long ID { get; set; }
        public long ReferenceType { get; set; }
        public long ManifestID { get; set; }
        public long DriverID { get; set; }
        public long VehicleTypeID { get; set; }
        public long FleetID { get; set; }
        public long QuestionSetID { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public long UserID { get; set; }
        public DateTime AnswerTime { get; set; }
        public System.Drawing.Image SignatureImage { get; set; }
        public long TripPlanID { get; set; }
    }
}
