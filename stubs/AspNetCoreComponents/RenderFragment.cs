// Stand-in for the two Microsoft.AspNetCore.Components types that LANTAVIA.Entities names
// (Dashboard/Tiles/ListingTile.cs). No served version of that package targets .NET Framework,
// so this file is compiled into LANTAVIA.Entities. It renders nothing itself.
namespace Microsoft.AspNetCore.Components.Rendering
{
    /// <summary>
    /// Receives the content that a RenderFragment writes.
    /// </summary>
    public class RenderTreeBuilder
    {
    }
}

namespace Microsoft.AspNetCore.Components
{
    /// <summary>
    /// A piece of UI content that writes itself into a RenderTreeBuilder.
    /// </summary>
    public delegate void RenderFragment(Rendering.RenderTreeBuilder builder);
}
