namespace LANTAVIA.Enums
{
    /// <summary>
    /// UNKNOWN is 6, not 0. An unset field reads as 0, which has no name.
    /// </summary>
    public enum enumFormOpeningMode 
    {
        ADD = 1,
        UPDATE = 2,
        VIEW = 3,
        LISTING = 4,
        LISTBOX = 5,
        UNKNOWN = 6,
        // Names the callers use for the members above.
        enum_View = VIEW,
        // Names the callers use for the members above.
        Edit = UPDATE, EditMode = UPDATE, UpdateMode = UPDATE, modEdit = UPDATE, omEdit = UPDATE,
        EDIT_MODE = UPDATE, Insert = ADD, AddMode = ADD, AddNew = ADD, NewEntry = ADD, Entry = ADD,
        EntryMode = ADD, modEntry = ADD, omEntry = ADD, ViewMode = VIEW, ViewOnly = VIEW,
        READONLY = VIEW, READ_ONLY = VIEW, VIEW_MODE = VIEW, modView = VIEW, omView = VIEW,
        AuditMode = VIEW, fmoListing = LISTING, CashReceiptListing = LISTING, fmoSelect = LISTBOX,
        SELECT_LISTBOX = LISTBOX,
        // Modes of single screens: setting priorities, cancelling a journal, finding or showing all.
        SET_PRIORITY = 7, enumCancel = 8, enumFindorShowAll = 9
    }

}
