/*
 * Numbers the menu actions 0 to 3 by their order, so inserting a member shifts the values after
 * it.
 */
namespace LANTAVIA.Enums
{
    public enum enumCustomItemMenuAction
    {
        DocumentOpen = 0,
        DocumentEditMenuPlacement,
        DocumentDesignEdit,
        DocumentDesignView,
    }
}
