/// <summary>
/// Job is 1, Chassis 2 and Run 3; a zero value has no name.
/// </summary>
public enum eMFGGroupJobComplete
{
    Job = 1,
    Chassis = 2,
    Run = 3,
}
