/*
 * Describes a vehicle type: tyre and spare counts, weight, cubic and container capacities,
 * question set IDs, flags, category, audit fields, code, description and active state.
 */
using System;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Enums;


namespace LANTAVIA.Entities
{
    public class cls_TMS_VehicleType
    {
        #region properties
        public long ID { get; set; }
        public int Tyres { get; set; }
        public int Spares { get; set; }
        public double KGCapacity { get; set; }
        public double CubicCapacity { get; set; }
        public double ContainerCapacity { get; set; }
        public long PreTripQuestionSetID { get; set; }
        /// <summary>
        /// PrimeMoverFlag is an int while CasualFlag is YesNoType, so the two flags take different
        /// kinds of values.
        /// </summary>
        public int PrimeMoverFlag { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public double AverageDistance { get; set; }
        public YesNoType CasualFlag { get; set; }
        public long CategoryID { get; set; }
        public long ManifestStartQuSetID { get; set; }
        public long ManifestCompleteQuSetID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        /// <summary>
        /// Defaults to Yes for a newly constructed type.
        /// </summary>
        public LANTAVIA.Enums.YesNoType Active { get; set; } = YesNoType.Yes;
        #endregion
    }
}
