/*
 * One meter reading tied to a reference by type, ID and line, with its value as text, where it was
 * taken, and who created and entered it. Clone gives a shallow copy through ICloneable.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for meter reading.
    /// </summary>
    public class cls_MeterReading : ICloneable
    {
        public long ID { get; set; }
        public long ReferenceTypeID { get; set; }
        public long ReferenceID { get; set; }
        public long ReferenceLineID { get; set; }
        public int LineNumber { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        /// <summary>
        /// Value is a string, so numeric readings have to be parsed by the caller.
        /// </summary>
        public string Value { get; set; } = "";
        public long RecordingTypeID { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public DateTime CreatedDateTime { get; set; }
        public long CreatedByID { get; set; }
        public DateTime ValueEnteredDateTime { get; set; }
        public long ValueEnteredByID { get; set; }
        public bool _IsDeleted { get; set; }

        /// <summary>
        /// Shallow copy: lists and objects held by this one are shared with the copy.
        /// </summary>
        public object Clone()
        {
            // Every member here is a value type or a string, so the copy shares no mutable state
            // with the original.
            return MemberwiseClone();
        }
    }
}
