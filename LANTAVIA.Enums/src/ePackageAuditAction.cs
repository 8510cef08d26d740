/// <summary>
/// Starts at 1; 0 is not an action.
/// </summary>
public enum ePackageAuditAction
{
    Entry = 1,
    AddConsignment = 2,
    RemoveConsignment = 3,
    Deconstruct = 4,
    // Names the callers use for the members above.
    Created = Entry, Add = AddConsignment, Deconstructed = Deconstruct
}
