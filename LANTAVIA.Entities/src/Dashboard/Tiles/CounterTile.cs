/*
 * Counter tile settings; CounterDays starts at 30 and ItemPercentage at zero.
 */
using LANTAVIA.Enums.Dashboard;

namespace LANTAVIA.Entities.Dashboard.Tiles
{
    public class CounterTile : DashboardTileBase
    {
        public CounterType CounterType { get; set; }
        public decimal ItemPercentage { get; set; }
        public int CounterDays { get; set; } = 30;
    }
}
