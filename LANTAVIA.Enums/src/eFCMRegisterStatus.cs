/// <summary>
/// Created = 0 is the default status.
/// </summary>
public enum eFCMRegisterStatus
{
    Created = 0,
    Cancelled = 1,
    // Names the callers use for the members above.
    RegisterExtractCreated = Created
}
