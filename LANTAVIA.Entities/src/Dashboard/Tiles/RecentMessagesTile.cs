/*
 * Declares no members beyond the title, subtitle, width and alignment fields of its base.
 */
namespace LANTAVIA.Entities.Dashboard.Tiles
{
    public class RecentMessagesTile : DashboardTileBase
    {
    }
}
