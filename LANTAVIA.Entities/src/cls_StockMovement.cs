/*
 * Describes one stock movement between warehouses, with from and to warehouse, area and
 * work-centre IDs, kit details and replenishment options, plus its lines and the packages being
 * moved. The lines array and the packages list start empty, so a new instance can be enumerated
 * without a null check unless either is later set to null.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;


namespace LANTAVIA.Entities
{
    public class cls_StockMovement
    {
        public long ID { get; set; }
        public string StockMovementNo { get; set; } = "";
        public DateTime StockMovementDate { get; set; }
        public long PrincipalID { get; set; }
        public long FromWarehouseID { get; set; }
        public long ToWarehouseID { get; set; }
        public DateTime CreatedDateTime { get; set; }
        public long UserID { get; set; }
        public long StatusID { get; set; }
        public string Reference { get; set; } = "";
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long FromWhsAreaID { get; set; }
        public long FromWorkCentreID { get; set; }
        public long ToWhsAreaID { get; set; }
        public long ToWorkCentreID { get; set; }
        public long AssignedToID { get; set; }
        public long ReplenishMethodID { get; set; }
        public long ProdReportGroupID { get; set; }
        public int StockMovementType { get; set; }
        public long KitProductID { get; set; }
        public long KitBinLocationID { get; set; }
        /// <summary>
        /// KitQuantity and SellPrice are decimal, while the quantities on movement lines and batch
        /// details are double, so mixing them needs an explicit cast.
        /// </summary>
        public decimal KitQuantity { get; set; }
        public YesNoType ConvertProduct { get; set; }
        public DateTime MfgDate { get; set; }
        public decimal SellPrice { get; set; }
        public DateTime ActualMovementDate { get; set; }
        public int PriorityOption { get; set; }       // 1 = No Priority :: 2 = replenish
        public int IsReplenishmentFlag { get; set; }  // 1 = replenishment :: 0 = no replenishment
                                                      // This flag is used to determine Movement Type, Replenishment or Crossdock, to send to WQM to send with the status.
                                                      //  IsReplenishmentFlag  (1)  Replenishment
        public YesNoType AllowMoveFromPackagesFlag { get; set; }      // 1 = Move from packages :: 0 = Not allowed to move from packages
        /// <summary>
        /// The lines array has a fixed size, so adding a line means assigning a new, larger array;
        /// the packages list below can grow in place.
        /// </summary>
        public cls_StockMovementLine[] StockMovementLines { get; set; } = Array.Empty<cls_StockMovementLine>();
        public List<cls_StockMovementPackage> StockMovementPackages { get; set; } = new List<cls_StockMovementPackage>() { };
        public bool _WarehouseInStocktake { get; set; }
        public cls_StockMovement()
        {
        }
    }
}
