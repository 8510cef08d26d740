/// <summary>
/// Created = 0 is the default status.
/// </summary>
public enum eFCMRegisterStatus
{
    Created = 0,
    Cancelled = 1,
}
