/*
 * Chart tile settings on top of the shared tile fields; CounterDays is 30 and ItemPercentage zero
 * until set.
 */
using LANTAVIA.Enums.Dashboard;

namespace LANTAVIA.Entities.Dashboard.Tiles
{
    public class ChartTile : DashboardTileBase
    {
        public ChartType ChartType { get; set; }
        public ChartDataType ChartDataType { get; set; }
        public decimal ItemPercentage { get; set; }
        public int CounterDays { get; set; } = 30;
    }
}
