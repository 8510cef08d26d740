/*
 * Holds one forecast offset quantity per period, product and warehouse as a whole number. It maps
 * to the SalesForecastOffset table with IsSync false, and every field is flagged Sync = false.
 */
namespace LANTAVIA.Entities
{
    [cls_Sync.Table("SalesForecastOffset", IsSync = false, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_SalesForecastOffset : cls_Sync
    {
        [Field(Sync = false)]
        public long ID { get; set; }
        [Field(Sync = false)]
        public long PeriodID { get; set; }
        [Field(Sync = false)]
        public long ProductID { get; set; }
        [Field(Sync = false)]
        public long WarehouseID { get; set; }
        [Field(Sync = false)]
        public long ForecastOffsetQty { get; set; }
    }
}
