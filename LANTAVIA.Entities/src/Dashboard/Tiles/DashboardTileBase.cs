/*
 * Fields shared by the tile classes that derive from it; width defaults to a third and RightAlign
 * to false.
 */
using LANTAVIA.Enums.Dashboard;

namespace LANTAVIA.Entities.Dashboard.Tiles
{
    public abstract class DashboardTileBase
    {
        public string Title { get; set; }
        public string SubTitle { get; set; }
        public TileSize TileColumns { get; set; } = TileSize.Third;
        public bool RightAlign { get; set; }
    }
}
