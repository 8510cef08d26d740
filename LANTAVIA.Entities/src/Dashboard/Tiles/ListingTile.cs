/*
 * Tile carrying a Blazor render fragment for grid columns and untyped grid data; paging is on by
 * default at five rows. The parameterless constructor leaves both null.
 */
using Microsoft.AspNetCore.Components;

namespace LANTAVIA.Entities.Dashboard.Tiles;

public class ListingTile : DashboardTileBase
{
    public ListingTile()
    {
    }

    public ListingTile(RenderFragment gridColumns, object gridData)
    {
        GridColumns = gridColumns;
        GridData = gridData;
    }

    public RenderFragment GridColumns { get; set; }
    public object GridData { get; set; }
    public int PageSize { get; set; } = 5;
    public bool AllowPaging { get; set; } = true;
}
