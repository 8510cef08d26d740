/*
 * Records one tyre's stay on a fleet or location, with in and out dates, start and last odometer
 * and tread readings, position and completion.
 */
using System;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_TyreMovement
    {
        #region property declarations

        public long ID { get; set; }
        public DateTime DateIn { get; set; }
        public DateTime DateOut { get; set; }
        public long TyreID { get; set; }
        public long FleetID { get; set; }
        public long LocationID { get; set; }
        public int ActualOdomStart { get; set; }
        public int IndicatedOdomStart { get; set; }
        public int TreadDepthStart { get; set; }
        /// <summary>
        /// Start and last readings are separate fields, so a distance such as 10500 − 10000 = 500
        /// must be worked out by the caller.
        /// </summary>
        public int ActualOdomLast { get; set; }
        public int IndicatedOdomLast { get; set; }
        public int TreadDepthCurrent { get; set; }
        /// <summary>
        /// A long, while PreviousPosition is an int.
        /// </summary>
        public long CurrentPosition { get; set; }
        public YesNoType Completed { get; set; }
        public long PreviousFleetID { get; set; }
        public int PreviousPosition { get; set; }
        public long ReasonID { get; set; }
        public string Comments { get; set; } = "";

        public long _ReadingTypeID { get; set; }
        #endregion
    }
}
